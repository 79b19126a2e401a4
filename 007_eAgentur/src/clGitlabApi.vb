' Wraps a GitLab API client for one repository, space and branch, so configuration files can be
' read from and committed to that branch. Push methods compare local content against a
' path-to-blob-hash map, build batched commit requests and send them through a helper that retries
' with updates when the server reports a duplicate file. The hash map comes either from database
' rows or from the paged remote tree, and is cached per branch in RepositoryTree. LastFetch stores
' the head commit id the cache matches. Remaining members are thin pass-throughs for projects,
' branches, users, tokens, members, commits and diffs.
Imports Newtonsoft.Json
Imports mimevel.apiclient
Imports mimevel.apiclient.gitlab
Imports mimevel.apiclient.gitlab.commit
Imports mimevel.apiclient.gitlab.commit.post
Imports mimevel.apiclient.gitlab.repository.tree

Public Class clGitlabApi
    Public Const MIMEVEL_CONFIGURATION As String = "MIMEVEL_CONFIGURATION"

    Private oClient As GitLabClient
    ''' <summary>
    ''' Branch name to the head commit id that the cached tree in RepositoryTree matches, or the
    ''' commit id produced by the last push on that branch.
    ''' </summary>
    Private LastFetch As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Branch name to a map of repository file path to git blob SHA-1. The same dictionary instance
    ''' is handed to push methods, so their edits update this cache directly.
    ''' </summary>
    Private RepositoryTree As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
    Private oErrorSettings As JsonSerializerSettings

    ''' <summary>
    ''' Packs the arguments into the configuration dictionary the client reads; the branch goes
    ''' under the key "banch" as written. strSpace defaults to "customer".
    ''' </summary>
    Public Sub New(strGitLabServerURL As String, strApiKey As String, strReponame As String, strBranch As String, Optional strSpace As String = "customer")
        Dim oConfig As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        oConfig.Add("url", strGitLabServerURL)
        oConfig.Add("key", strApiKey)
        oConfig.Add("repo", strReponame)
        oConfig.Add("space", strSpace)
        oConfig.Add("banch", strBranch)
        oClient = New GitLabClient(oConfig, MIMEVEL_CONFIGURATION)
    End Sub

    Public ReadOnly Property Branch As String
        Get
            ' Reads the client's branch, which GetCommits can change on the shared client.
            Return oClient?.Branch
        End Get
    End Property

    ''' <summary>
    ''' Sends one commit of delete actions with no size batching, then records the new commit id as
    ''' the branch's last fetch.
    ''' </summary>
    Public Function PushRepositoryDelete(strMessage As String, arrDeleteFiles As List(Of String)) As String

        Dim arrShas As Dictionary(Of String, String)
        ' The debug flag chooses the remote tree over the hashes stored in the database.
        If mdTools.IsDebugFlagTrue("CONFIG_MGMT_DISABLE_USE_OF_DATABASE_HASHES_FOR_PUSH", False) Then
            arrShas = GetRepositoryShas() ' optional parameter is null
        Else
            arrShas = GetLocalRepositoryShas()
        End If

        Dim aRequest As commit.post.Request = CreateCommitBaseRequest(strMessage)

        For Each strFile As String In arrDeleteFiles
            aRequest.addAction(New commit.post.Action("delete", strFile))
            ' arrShas may be the cached instance in RepositoryTree, so removing the path keeps
            ' that cache in line with the commit.
            arrShas.Remove(strFile)
        Next

        Dim oResponse As commit.post.Response = oClient.CommitChanges(aRequest)

        LastFetch(Branch) = oResponse.id
        Return oResponse.id
    End Function

    ''' <summary>
    ''' Sends a request with no actions; allow_empty lets the server accept it as an empty commit.
    ''' LastFetch is not updated, so the next GetRepositoryShas sees a new head and fetches the tree
    ''' again.
    ''' </summary>
    Public Function PushRepositoryTest() As String

        Dim aRequest As commit.post.Request = CreateCommitBaseRequest("test")
        Dim oResponse As commit.post.Response = oClient.CommitChanges(aRequest)
        Return oResponse.id
    End Function

    ''' <summary>
    ''' Creates or updates every file not listed as a rename, then sends moves for renamed files.
    ''' Commits are split into parts whose messages gain " (1)", " (2)" and so on. Unchanged files
    ''' are skipped by comparing git blob hashes. Each key of arrRenamedFiles is a new path and must
    ''' also be a key of arrPushFiles, because its content is read through the indexer. Returns the
    ''' id of the last commit, or Nothing when no request was sent.
    ''' </summary>
    Public Function PushRepository(strMessage As String, arrPushFiles As Dictionary(Of String, Byte()), arrRenamedFiles As Dictionary(Of String, String)) As String
        Dim arrShas As Dictionary(Of String, String)
        If mdTools.IsDebugFlagTrue("CONFIG_MGMT_DISABLE_USE_OF_DATABASE_HASHES_FOR_PUSH", False) Then
            arrShas = GetRepositoryShas() ' optional parameter is null
        Else
            arrShas = GetLocalRepositoryShas()
        End If

        Dim oResponse As commit.post.Response = Nothing
        Dim lSize As Long = 0
        Dim nPart As Integer = 0
        Dim aRequest As commit.post.Request = CreateCommitBaseRequest(strMessage)

        For Each oFile As KeyValuePair(Of String, Byte()) In arrPushFiles
            ' Renamed files are left for the move loop, so they are not also sent as create or
            ' update actions.
            If Not arrRenamedFiles.ContainsKey(oFile.Key) Then
                Dim strFileName As String = oFile.Key.Replace("\", "/")

                ' Size is counted before the hash check, so unchanged files still move the batch
                ' toward its size limit.
                lSize += oFile.Value.Length

                If arrShas.ContainsKey(strFileName) Then
                    Dim strsha As String = arrShas(strFileName)
                    Dim strLocalSHa As String = CalcBlobHash(oFile.Value)
                    ' The cache is set to the local hash before comparing, so it reflects the
                    ' content that is about to be pushed.
                    arrShas(strFileName) = strLocalSHa
                    If strsha = strLocalSHa Then
                        Continue For
                    End If

                    aRequest.addAction(New commit.post.Action("update", strFileName, System.Convert.ToBase64String(oFile.Value), "base64"))
                Else
                    aRequest.addAction(New commit.post.Action("create", strFileName, System.Convert.ToBase64String(oFile.Value), "base64"))
                    ' New files enter the cache with their computed hash, so a later push of the
                    ' same content is skipped as unchanged.
                    arrShas(strFileName) = CalcBlobHash(oFile.Value)
                End If


                ' A batch is flushed past 500000 bytes or 1000 actions. Example: files of 300000
                ' and 250000 bytes give lSize 550000 after the second file, so both are committed
                ' together and a new request "msg (1)" starts.
                If lSize > 500000 OrElse aRequest.actions.Length > 999 Then
                    oResponse = ExecuteCommitChangesRequest(aRequest)
                    nPart += 1
                    aRequest = CreateCommitBaseRequest(strMessage & " (" & nPart & ")")
                    lSize = 0
                End If

            End If
        Next


        ' Flushes the remaining creates and updates so the moves start in a fresh request whose
        ' message carries the next part number.
        If aRequest.actions.Length > 0 Then
            oResponse = ExecuteCommitChangesRequest(aRequest)
            nPart += 1
            aRequest = CreateCommitBaseRequest(strMessage & " (" & nPart & ")")
        End If

        For Each Rename As KeyValuePair(Of String, String) In arrRenamedFiles
            ' A rename with Nothing as content sends a move without content; the move is counted
            ' as 300 bytes toward the batch limit.
            Dim oAction As New commit.post.Action("move", Rename.Key, If(arrPushFiles(Rename.Key) Is Nothing, Nothing, System.Convert.ToBase64String(arrPushFiles(Rename.Key))), "base64")
            oAction.previous_path = Rename.Value
            lSize += If(arrPushFiles(Rename.Key) Is Nothing, 300, arrPushFiles(Rename.Key).Length)
            ' The old path is dropped from the hash cache; the new path is not added.
            arrShas.Remove(Rename.Value)
            aRequest.addAction(oAction)
            If lSize > 500000 Then
                oResponse = ExecuteCommitChangesRequest(aRequest)
                nPart += 1
                aRequest = CreateCommitBaseRequest(strMessage & " (" & nPart & ")")
                lSize = 0
            End If
        Next

        If aRequest.actions.Length > 0 Then
            oResponse = ExecuteCommitChangesRequest(aRequest)
        End If
        ' Reached when every file was unchanged and there were no renames, so nothing was
        ' committed and LastFetch stays as it was.
        If oResponse Is Nothing Then
            Return Nothing
        End If

        ' Recording the new head lets GetRepositoryShas return the hash map just updated above
        ' instead of downloading the tree again.
        LastFetch(Branch) = oResponse.id
        Return oResponse.id
    End Function

    ''' <summary>
    ''' Sends a commit. On an API error whose JSON message says the file already exists, it rebuilds
    ''' the request and retries recursively. That retry path runs only while oErrorSettings is still
    ''' unset, which means on this instance's first failure; after that, errors are rethrown by the
    ''' outer Throw.
    ''' </summary>
    Private Function ExecuteCommitChangesRequest(oRequest As Request) As commit.post.Response
        Dim oResponse As commit.post.Response
        Try
            oResponse = oClient.CommitChanges(oRequest)
        Catch e As mimevel.apiclient.APIClientException
            Try
                If oErrorSettings Is Nothing Then
                    oErrorSettings = New JsonSerializerSettings With {
                        .NullValueHandling = NullValueHandling.Ignore,
                        .DateFormatString = "yyyy-MM-dd'T'HH:mm:ssZ",
                        .Error = Sub(oSender, oArgs) oArgs.ErrorContext.Handled = True
                    }
                    ' The exception message is parsed as a GitLab error object.
                    Dim oError As gitlab.error.Error = JsonConvert.DeserializeObject(Of gitlab.error.Error)(e.Message)
                    ' Duplicate file found? => Retry with update instead of create
                    Dim oNewRequest As Request = CreateCommitBaseRequest(oRequest.commit_message)
                    ' For any other message no actions are copied into oNewRequest, so the method
                    ' returns Nothing instead of throwing.
                    If oError.message.Equals("A file with this name already exists") Then
                        For Each oAction As commit.post.Action In oRequest.actions
                            ' Each create is checked against the remote file. If the content
                            ' differs, the action becomes an update. If the content is identical,
                            ' empty or could not be fetched, the action is dropped. Actions that
                            ' are not creates are kept unchanged.
                            If oAction.action = "create" Then
                                Try
                                    Dim arrContent As Byte() = oClient.GetFileByFileName(oAction.file_path)
                                    If arrContent IsNot Nothing AndAlso arrContent.Length > 0 Then
                                        If System.Convert.ToBase64String(arrContent).Equals(oAction.content) = False Then
                                            ' Fix error! File with same name already exists
                                            oAction.action = "update"
                                            oNewRequest.addAction(oAction)
                                        End If
                                    End If
                                Catch exGetFile As mimevel.apiclient.APIClientException
                                    ' Something went wrong with the file retrieval request
                                End Try
                            Else
                                oNewRequest.addAction(oAction)
                            End If
                        Next
                    End If
                    If oNewRequest.actions IsNot Nothing AndAlso oNewRequest.actions.Length > 0 Then
                        ' Recursing means a second duplicate error on the rebuilt request is
                        ' rethrown, because oErrorSettings is set by then.
                        oResponse = ExecuteCommitChangesRequest(oNewRequest)
                    Else
                        Return Nothing
                    End If
                    Return oResponse
                End If
            Catch ex As Exception
                Throw
            End Try
            Throw
        End Try
        Return oResponse
    End Function

    ''' <summary>
    ''' Every commit message gets a CRLF followed by the software name and version. The author name
    ''' is built from the space and repository in lower case, followed by the user id unchanged.
    ''' </summary>
    Private Function CreateCommitBaseRequest(strMessage As String) As commit.post.Request
        Dim oRequest As New commit.post.Request
        oRequest.commit_message = strMessage + vbCrLf + mdGlobals.SoftwareName + " " + mdAutoUpdate.GetMyVersion(False)
        ' Allows a request with no actions to still create a commit, which PushRepositoryTest
        ' relies on.
        oRequest.allow_empty = True
        oRequest.branch = oClient.Branch
        oRequest.author_name = oClient.Space.ToLower & "_" & oClient.Repository.ToLower & "_" & mdGlobals.User.UserID
        Return oRequest
    End Function

    ''' <summary>
    ''' Returns path-to-hash pairs for blobs only; tree entries are skipped. The cached map is
    ''' reused only when LastFetch and the current remote head id are equal for the branch.
    ''' Otherwise the whole tree is paged in and stored as the new cache.
    ''' </summary>
    Public Function GetRepositoryShas(Optional oProgress As clProgressCallback = Nothing) As Dictionary(Of String, String)
        Dim oRet As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim oHead As gitlab.commit.get.Response = oClient.RepositoryHead()
        Dim strLastFetch As String = Nothing
        If LastFetch.TryGetValue(oClient.Branch, strLastFetch) Then
            Dim arrLastRepositoryTree As Dictionary(Of String, String) = Nothing
            If strLastFetch.Equals(oHead.id) AndAlso RepositoryTree.TryGetValue(oClient.Branch, arrLastRepositoryTree) AndAlso arrLastRepositoryTree IsNot Nothing Then
                Return arrLastRepositoryTree
            End If
        End If
        ' If the progress callback is cancelled, the tree comes back empty, and that empty map is
        ' cached for the current head.
        For Each oTreeItem As repository.tree.TreeItem In GetRepositoryTree(oProgress)
            If oTreeItem.type = "blob" Then
                oRet(oTreeItem.path) = oTreeItem.id
            End If
        Next

        LastFetch(oClient.Branch) = oHead.id
        RepositoryTree(oClient.Branch) = oRet
        Return oRet
    End Function

    ''' <summary>
    ''' Uses hashes stored in the database only when the stored last git head equals the remote
    ''' head. Otherwise it falls back to GetRepositoryShas. Either way the result becomes the
    ''' branch's cache entry.
    ''' </summary>
    Private Function GetLocalRepositoryShas() As Dictionary(Of String, String)
        Dim oRet As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim oHead As gitlab.commit.get.Response = oClient.RepositoryHead()

        If mdConfigurationManagement.GetLastGitHead(Branch) = oHead.id Then

            Using conData As clDataBlock = CType(clDataBlockPool.Acquire("clGitLabAPI"), clDataBlock)
                Dim oQuery As New clSQLQueryNew(eAgentur.xtbl.CE.Table, enSqlFlags.None)
                ' The first field becomes the dictionary key and the second the value; callers
                ' look entries up by repository file path. Dictionary.Add throws if the query
                ' yields the same key twice.
                oQuery.Fields.AddRange(New String() {"9V800", "9V801"})
                ' Rows are limited to the client's current branch.
                oQuery.Where.AddSimplePart("9V802", oClient.Branch)
                Using oReader As System.Data.Common.DbDataReader = conData.GetDataEngine().GetDataReaderFromQuery(oQuery, True, Nothing, True, True, -1)
                    While oReader.Read()
                        oRet.Add(oReader.GetString(0), oReader.GetString(1))
                    End While
                    oReader.Close()
                End Using
            End Using
            RepositoryTree(oClient.Branch) = oRet
        Else
            Return GetRepositoryShas()
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Only a 404 on the head leads on: if GetProject also returns 404, the project and then the
    ''' branch are created. If the project exists, nothing is created. API errors with other status
    ''' codes are swallowed at either level.
    ''' </summary>
    Public Sub CreateProjectAndBranch()
        Try
            GetRepositoryHead()
        Catch ex As mimevel.apiclient.APIClientException
            If ex.StatusCode.GetValueOrDefault = 404 Then
                ' maybe the project does not exists or the branch does not exist
                Try
                    GetProject() ' Throws error for proper handing
                Catch e As mimevel.apiclient.APIClientException
                    If e.StatusCode.GetValueOrDefault = 404 Then
                        ' we need to create the project first!
                        CreateProject()
                        ' and the branch
                        CreateBranch()
                    End If
                End Try
            End If
        End Try

    End Sub
    Public Function GetRepositoryHead() As gitlab.commit.get.Response
        Return oClient.RepositoryHead()
    End Function

    ''' <summary>
    ''' Requests the recursive tree 100 items per page, starting at page 1, until a page comes back
    ''' empty or Nothing. The server's page count, returned through nSiteCount, is used only for
    ''' progress text.
    ''' </summary>
    Public Function GetRepositoryTree(Optional oProgress As clProgressCallback = Nothing) As List(Of repository.tree.TreeItem)
        Dim nPage As Integer = 1
        Dim lRepo As New List(Of repository.tree.TreeItem)
        Dim result As repository.tree.TreeItem()
        Dim blMax As Boolean = False
        Dim nMaxPage As Integer = -1

        Do
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                ' Cancellation discards the pages already fetched.
                Return New List(Of repository.tree.TreeItem)
            End If

            Dim nSiteCount As Integer
            result = oClient.RepositoryTree(True, nSiteCount, nPage, 100, Nothing, Nothing, Nothing)
            If nSiteCount > 0 Then
                nMaxPage = nSiteCount
            End If

            If result IsNot Nothing AndAlso result.Length > 0 Then
                lRepo.AddRange(result)
            End If

            If oProgress IsNot Nothing Then
                If Not blMax Then
                    ' The maximum is raised once, by the page count plus one for the final empty
                    ' page. If no page count was reported, nMaxPage is still -1 and 0 is added.
                    oProgress.ProgressMax += nMaxPage + 1
                    blMax = True
                End If
                oProgress.Increment(1, mdGlobals._TF("Download Repository ({2}) ({0}/{1})", nPage, nMaxPage + 1, Branch))
            End If

            nPage += 1

        Loop While result IsNot Nothing AndAlso result.Length > 0

        Return lRepo
    End Function

    Public Function CreateBranch() As JSONHashTable
        ' Creates the client's branch from "master" and returns the response as a JSON hash table
        ' by serializing it and parsing it again.
        Return clJSON.ParseJSON(JsonConvert.SerializeObject(oClient.CreateBranch(Branch, "master")))
    End Function

    ''' <summary>
    ''' Removes protection only if the branch appears in the protected list. A 403 is ignored, so
    ''' the method returns True even when the user lacked rights; other API errors are rethrown.
    ''' </summary>
    Public Function UnprotectBranch() As Boolean
        Try
            Dim arrProtectedBranches As System.Collections.Generic.List(Of gitlab.branch.model.protectedBranch) = oClient.GetProtectBranches()
            If arrProtectedBranches.Exists(Function(b)
                                               Return b.name = Branch
                                           End Function) Then
                oClient.UnprotectBranch(Branch)
            End If
        Catch e As mimevel.apiclient.APIClientException
            If Not (e.StatusCode.HasValue AndAlso e.StatusCode = 403) Then
                Throw
            Else
                'Do nothing because the user has insufficent rights
            End If
        End Try
        Return True
    End Function

    Public Function GetProjects() As JSONHashTable
        Return clJSON.ParseJSON(JsonConvert.SerializeObject(oClient.GetProjects()))
    End Function

    Public Function GetProject() As JSONHashTable
        Return clJSON.ParseJSON(JsonConvert.SerializeObject(oClient.GetProject()))
    End Function

    Public Function CreateProject() As JSONHashTable
        Return clJSON.ParseJSON(JsonConvert.SerializeObject(oClient.CreateProject()))
    End Function

    Public Function GetSpace() As gitlab.namespaces.Response
        Return oClient.Namespace()
    End Function

    Public Function GetFile(strHash As String) As Byte()
        Return oClient.GetFileBySha(strHash)
    End Function

    Public Function GetFileByFilePath(strFileName As String) As Byte()
        Return oClient.GetFileByFileName(strFileName)
    End Function

    Public Function GetFileMetaInfoByFilePath(strFileName As String) As Dictionary(Of String, String)
        Return oClient.GetFileMetaInfoByFileName(strFileName)
    End Function

    Public Function CreateUser(strUserName As String, strEmail As String, strPassword As String) As JSONHashTable
        Dim oUser As New gitlab.user.post.Request
        oUser.name = strUserName
        oUser.username = strUserName
        oUser.email = strEmail
        oUser.password = strPassword
        oUser.skip_confirmation = True
        Return clJSON.ParseJSON(JsonConvert.SerializeObject(oClient.CreateUser(oUser)))
    End Function

    Public Function GetUser(strUserName As String) As JSONHashTable
        Return clJSON.ParseJSON(JsonConvert.SerializeObject(oClient.UserInfo(strUserName)))
    End Function

    Public Function CreateUserToken(strUserID As String, strTokenName As String) As gitlab.user.impersonationTokens.post.Response
        Dim oAccessToken As gitlab.user.impersonationTokens.post.Request = New gitlab.user.impersonationTokens.post.Request
        oAccessToken.name = strTokenName
        oAccessToken.scopes = {"api"}
        ' The token expires 364 days from today. In a .NET custom format string, "/" is replaced
        ' by the current culture's date separator.
        oAccessToken.expires_at = Date.Today.AddDays(364).ToString("yyyy/MM/dd")
        Return oClient.AddImpersonationToken(strUserID, oAccessToken)
    End Function

    ''' <summary>
    ''' An existing member is returned as is, without changing their access level. Otherwise the
    ''' user is added with access level 30 on the client's project.
    ''' </summary>
    Public Function SetUserPermissionDeveloper(strUserID As String) As gitlab.project.member.model.user
        Dim currentUsers As gitlab.project.member.get.Response = oClient.GetMembers()
        If currentUsers.Exists(Function(m) m.id = strUserID) Then
            Return currentUsers.First(Function(m) m.id = strUserID)
        End If
        Dim oAccessLevel As gitlab.project.member.post.Request = New gitlab.project.member.post.Request
        oAccessLevel.id = oClient.Project
        oAccessLevel.user_id = strUserID
        oAccessLevel.access_level = 30
        Return oClient.AddMember(oAccessLevel)
    End Function

    ''' <param name="nPage">Page Number for Pagination, start with 1</param>
    Public Function GetCommits(strBranch As String, nPage As Integer) As gitlab.commit.post.Response()
        ' Sets the branch on the shared client, so Branch and every later push or fetch on this
        ' instance use strBranch from then on.
        oClient.Branch = strBranch
        Return oClient.Commits(100, nPage, Nothing, False)
    End Function

    Public Function GetDiff(strSha As String, nPageCount As Integer) As gitlab.commit.diff.Response()
        ' Requests one page of the commit's diff with 100 entries per page.
        Return oClient.DiffCommit(strSha, nPageCount, 100)
    End Function

    ''' <summary>
    ''' Computes the git blob id, which is the SHA-1 of "blob &lt;length&gt;", a zero byte, and then
    ''' the content. Example: for 3 bytes the header "blob 3" has 6 characters; ReDim gives 10
    ''' elements with the zero at index 6, and the content is copied from index 7.
    ''' </summary>
    Public Shared Function CalcBlobHash(arrContent As Byte()) As String
        Dim strTreeFile As String = "blob " + arrContent.Length.ToString
        Dim arrTree As Byte() = System.Text.Encoding.ASCII.GetBytes(strTreeFile)
        ReDim Preserve arrTree(arrContent.Length + strTreeFile.Length)
        arrContent.CopyTo(arrTree, strTreeFile.Length + 1)
        Dim shacalc As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
        shacalc.TransformFinalBlock(arrTree, 0, arrTree.Length)
        Dim strHash As String = ""
        For iy As Integer = 0 To shacalc.Hash.Length - 1
            ' Each byte becomes two lowercase hex digits; PadLeft restores the leading zero, so
            ' 0x0A gives "0a".
            strHash += String.Format("{0:x}", shacalc.Hash(iy)).PadLeft(2, "0"c)
        Next
        Return strHash
    End Function

    ''' <summary>
    ''' Überträgt die lokalen Stände der Konfigurationselemente ins Repository: geänderte Elemente als
    ''' ein Commit mit ihrem lokalen XML (LF-Zeilenenden wie im Repository), lokal gelöschte als Lösch-Commit.
    ''' </summary>
    Public Function PushLocalChangesToRemote(strMessage As String, lstElements As List(Of clConfigurationElement)) As Task
        ' Runs on a thread-pool task, so exceptions from the pushes surface through the returned
        ' Task. Changed files are committed before deletions, as two separate commits.
        Return Task.Run(Sub()
                            Dim dictFiles As New Dictionary(Of String, Byte())
                            Dim lstDeleteFiles As New List(Of String)
                            For Each oElement As clConfigurationElement In lstElements
                                If oElement.DeletedLocal Then
                                    ' Locally deleted elements without a server file name produce
                                    ' no delete action.
                                    If mdTools.IsNotEmpty(oElement.FileNameServer) Then lstDeleteFiles.Add(oElement.FileNameServer)
                                Else
                                    ' Keyed by FileName, so a later element with the same name
                                    ' overwrites an earlier one.
                                    dictFiles(oElement.FileName) = System.Text.Encoding.UTF8.GetBytes(oElement.GetLocalXML().Replace(vbCrLf, vbLf))
                                End If
                            Next
                            If dictFiles.Count > 0 Then PushRepository(strMessage, dictFiles, New Dictionary(Of String, String))
                            If lstDeleteFiles.Count > 0 Then PushRepositoryDelete(strMessage, lstDeleteFiles)
                        End Sub)
    End Function
End Class
