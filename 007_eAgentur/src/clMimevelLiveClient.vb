' Wraps a remote service's API clients behind one class for the rest of the application. The
' constructor builds an HTTP client and a WebSocket client that share one settings dictionary and
' one token callback, so every outgoing request is signed by GenerateAuthToken and BuildToken with
' an HMAC-SHA256 JWT. Most members forward one call to the HTTP client and turn any exception into
' a trace entry plus Nothing. Notification-style calls run on the thread pool without waiting for
' completion. The server version is fetched once, cached as a string, and used to decide whether a
' rights reload is sent.
Imports System.Text
Imports System.IdentityModel.Tokens.Jwt
Imports System.Security.Claims
Imports Microsoft.IdentityModel.Tokens
Imports mimevel.apiclient.mimevelLive
Imports mimevel.apiclient.mimevelLive.backoffice.api.v1

''' <summary>
''' Client for brokering everything from our internal c# app to mimevel.live
''' </summary>
Public Class clMimevelLiveClient
	''' <summary>
	''' Both clients stay Nothing when the constructor gets an empty address; the methods that check
	''' for Nothing then do nothing or return Nothing.
	''' </summary>
	Private moClient As mimevel.apiclient.mimevelLive.MimevelLiveClient
	Private moSocketClient As mimevel.apiclient.mimevelLive.MimevelLiveSocketClient

	''' <summary>
	''' Cached server version string; the server is asked again only while this is empty.
	''' </summary>
	Private mstrClientVersion As String = String.Empty

	''' <summary>
	''' Shared by reference with both clients, so they read the same "ServerAddress" entry.
	''' </summary>
	Private moSettings As New Dictionary(Of String, Object)


	Public Sub New(strServerAddress As String)
		If IsNotEmpty(strServerAddress) Then
			moSettings.Add("ServerAddress", strServerAddress)
			' Passing GenerateAuthToken as a delegate lets each client mint a fresh token with its
			' own chosen expiration instead of holding a fixed one.
			moClient = New mimevel.apiclient.mimevelLive.MimevelLiveClient(moSettings, "MimevelLive", AddressOf GenerateAuthToken)
			moSocketClient = New mimevel.apiclient.mimevelLive.MimevelLiveSocketClient(moSettings, AddressOf GenerateAuthToken)
		End If
	End Sub

	Public Class clSearchResult
		Inherits mimevel.apiclient.mimevelLive.get.Data

		Friend Function RowIdentifier() As clRowIdentifier
			' Converts the server's entity name back to a local table ID, the reverse of the
			' lookup in NextWebCounterValue.
			Return New clRowIdentifier(Me.key, Me.owner, TableMap.TableIDbyEntity(Me.entity))
		End Function
	End Class

	Public Function Search(strQuery As String) As List(Of clSearchResult)
		Dim oResults As New List(Of clSearchResult)

		Try
			' Any exception is swallowed, so callers get an empty list, or the rows added before
			' the failure, and never an error.
			SearchBase(strQuery, oResults)
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try

		Return oResults
	End Function

	Private Sub SearchBase(strQuery As String, o As List(Of clSearchResult))
		If moClient IsNot Nothing Then
			' The query is URL-encoded here because the client receives it as raw text.
			Dim xplResponse = moClient.Search(UrlEncode(strQuery))

			' Each row is positional: index 0 is app, 1 entity, 2 owner, 3 key and 4 title.
			For Each dt In xplResponse.result.data
				o.Add(New clSearchResult With {
					.app = dt(0),
					.entity = dt(1),
					.owner = dt(2),
					.key = dt(3),
					.title = dt(4)
				})
			Next

		End If
	End Sub

	Public Sub ReloadRights(strUser As String)
		If moClient IsNot Nothing Then
			' The comparison is strict, so a server reporting "5.31.330" is skipped and "5.31.331"
			' gets the call. An unknown or unparsable version yields 0.0.0, which also skips the
			' call.
			If GetMimevelLiveVersion() > New Version(5, 31, 330) Then
				' Fire-and-forget: the method returns at once and a failure only shows up in the
				' trace. The same holds for RefreshCache, ChangeNotify and ClearCache, and there
				' is no ordering guarantee between these calls.
				Task.Run(Sub()
							 Try
								 moClient.ReloadRights(strUser)
							 Catch ex As Exception
								 TraceError("clMimevelLiveClient:RightsReload", ex)
							 End Try
						 End Sub)
			End If
		End If
	End Sub

	Public Sub RefreshCache(cache As backoffice.api.v1.system.cache.RefreshCacheType)
		If moClient IsNot Nothing Then
			Task.Run(Sub()
						 Try
							 moClient.RefreshCache(cache)
						 Catch ex As Exception
							 TraceError("clMimevelLiveClient:RefreshCache", ex)
						 End Try
					 End Sub)

		End If
	End Sub

	Public Sub ChangeNotify(entity As String, owner As String, id As String)
		If moClient IsNot Nothing Then
			Task.Run(Sub()
						 Try
							 moClient.ChangeNotify(entity, owner, id)
						 Catch ex As Exception
							 TraceError("clMimevelLiveClient:ChangeNotify", ex)
						 End Try
					 End Sub)
		End If
	End Sub

	Public Sub ClearCache(strTable As String)
		If moClient IsNot Nothing Then
			Task.Run(Sub()
						 Try
							 moClient.ClearCache(strTable)
						 Catch ex As Exception
							 TraceError("clMimevelLiveClient:ClearCache", ex)
						 End Try
					 End Sub)
		End If
	End Sub

	Public Function GetMimevelLiveVersion(Optional bThrowException As Boolean = False) As Version
		Try
			If IsEmpty(mstrClientVersion) Then
				' If moClient is Nothing, this throws NullReferenceException, which the catch
				' below turns into a trace entry and 0.0.0. The null-conditional handles a missing
				' environment info object.
				mstrClientVersion = moClient.GetEnvironmentInfo()?.Version

				If IsEmpty(mstrClientVersion) Then
					If bThrowException Then
						Throw New mimevel.common.Exceptions.MimevelException("Es konnte keine Version vom mimevelLive Server abgerufen werden")
					End If

				End If

				If IsEmpty(mstrClientVersion) Then
					Return New Version(0, 0, 0)
				End If

			End If

			' The Version constructor needs at least "major.minor"; anything it cannot parse
			' throws, and the catch returns 0.0.0.
			Return New Version(mstrClientVersion)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetMimevelLiveVersion", ex)
		End Try

		'older live versions does not return a version because it does not matter.
		Return New Version(0, 0, 0)
	End Function

	Public Function NextWebCounterValue(strOwner As String, strTableId As String) As String
		If moClient IsNot Nothing Then
			' The local table ID is mapped to the server's entity name before the counter is
			' requested. Unlike most methods, a missing client raises an exception here instead of
			' returning a value.
			Return moClient.NextCounterValue(strOwner, TableMap(strTableId).Entity)
		Else
			Throw New mimevel.common.Exceptions.MimevelException("mimevelLive AdminService is not available")
		End If

	End Function

	Public Sub ValidateScriptForCore(strCode As String)
		Try
			' There is no Nothing check on moClient here.
			Dim response = moClient.ValidateScript(strCode)

			If Not response.Valid Then
				Dim errors = New List(Of mdScriptEngine.clErrorInformation)

				For Each oError In response.Errors
					errors.Add(New mdScriptEngine.clErrorInformation(oError))
				Next

				' Every server-reported error is wrapped and all of them are thrown together as
				' one script exception attributed to "TestFile".
				Throw New mdScriptEngine.clScriptException(errors.ToArray, "TestFile")
			End If

		Catch e As mimevel.apiclient.APIClientException
			LogException("clMimevelLiveClient:ValidateScriptForCore", e)

			' Transport or API failures become a single synthetic error with line -1, so callers
			' handle every validation failure through the same exception type.
			Throw New mdScriptEngine.clScriptException(
				New mdScriptEngine.clErrorInformation() {
					New mdScriptEngine.clErrorInformation(_TF("Interner Fehler beim Compilieren des Scripts am Live Server ({0})", e.Message), -1, 0, 0, "TestFile0", "")
				},
				"TestFile"
			)
		End Try
	End Sub

	Public Function GetFrontdeskOtpLoginToken(webLoginId As String) As String

		If moClient IsNot Nothing Then
			Dim payload = New backoffice.api.v1.system.frontdesk.support.otp_login.post.Request With {
				.WebLoginId = webLoginId
			}

			' The null-conditional returns Nothing when the server gives no response object.
			Return moClient.GetFrontdeskOtpLoginToken(payload)?.Token
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' From here on, each method forwards to the HTTP client, traces any exception and returns
	''' Nothing. This includes the case where moClient itself is Nothing.
	''' </summary>
	Public Function GetQueries() As backoffice.api.v1.outputpro.queries.get.Response
		Try
			Return moClient.GetQueries()
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetQueries", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetAllowedTemplates(queryId As String) As backoffice.api.v1.outputpro.queries.allowed_templates.get.Response
		Try
			Return moClient.GetAllowedTemplates(queryId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetAllowedTemplates", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetDataContainers() As backoffice.api.v1.outputpro.data_containers.get.Response
		Try
			Return moClient.GetDataContainers()
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetDataContainers", ex)
			Return Nothing
		End Try
	End Function

	Public Function CreateDataContainers(payload As backoffice.api.v1.outputpro.data_containers.post.Request) As backoffice.api.v1.outputpro.data_containers.get.Response
		Try
			Return moClient.CreateDataContainers(payload)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:CreateDataContainers", ex)
			Return Nothing
		End Try
	End Function

	Public Function CreateTask(payload As backoffice.api.v1.outputpro.print.tasks.post.Request) As backoffice.api.v1.outputpro.print.tasks.post.Response
		Try
			Return moClient.CreateTask(payload)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:CreateTask", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetTasks(templateId As String) As backoffice.api.v1.outputpro.print.tasks.get.Response
		Try
			Return moClient.GetTasks(templateId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetTasks", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetTask(taskId As String) As backoffice.api.v1.outputpro.print.tasks.post.Response
		Try
			Return moClient.GetTask(taskId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetTask", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetDocument(taskId As String, containerId As String, fileId As String) As String
		Try
			Return moClient.GetDocument(taskId, containerId, fileId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetDocument", ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' In a function returning Integer, Return Nothing yields 0, so a failed call here and in the
	''' other Integer wrappers returns 0.
	''' </summary>
	Public Function UpdateDocument(taskId As String, containerId As String, fileId As String, payload As backoffice.api.v1.outputpro.print.tasks.containers.documents.edit.put.Request) As Integer
		Try
			Return moClient.UpdateDocument(taskId, containerId, fileId, payload)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:UpdateDocument", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetResultDocument(taskId As String, containerId As String) As Byte()
		Try
			Return moClient.GetResultDocument(taskId, containerId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetResultDocument", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetgeneratedDocument(taskId As String, containerId As String, fileId As String) As Byte()
		Try
			Return moClient.GetGeneratedDocument(taskId, containerId, fileId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetgeneratedDocument", ex)
			Return Nothing
		End Try
	End Function

	Public Function GenerateDocuments(taskId As String) As Integer
		Try
			Return moClient.GenerateDocuments(taskId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GenerateDocuments", ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' The -1 defaults are passed through unchanged; what they mean for paging is decided by the
	''' client.
	''' </summary>
	Public Function GetDataContainerDetails(containerId As String, Optional offset As Integer = -1, Optional limit As Integer = -1) As backoffice.api.v1.outputpro.data_containers.get.DataContainerInfoResponse
		Try
			Return moClient.GetDataContainerDetails(containerId, offset, limit)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetDataContainerDetails", ex)
			Return Nothing
		End Try
	End Function

	Public Function ArchivePrintTask(containerId As String, payload As backoffice.api.v1.outputpro.print.tasks.archive.post.Request) As backoffice.api.v1.outputpro.print.tasks.archive.post.Response
		Try
			Return moClient.ArchivePrintTask(containerId, payload)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:ArchivePrintTask", ex)
			Return Nothing
		End Try
	End Function

	Public Function PrintingPrintTask(containerId As String) As Integer
		Try
			Return moClient.PrintingPrintTask(containerId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:PrintingPrintTask", ex)
			Return Nothing
		End Try
	End Function

	Public Function DeleteDocument(taskId As String, containerId As String, fileId As String) As Integer
		Try
			Return moClient.DeleteDocument(taskId, containerId, fileId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:DeleteDocument", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetTemplateFile(templateId As String) As Byte()
		Try
			Return moClient.GetTemplateFile(templateId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetTemplateFile", ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Forwards to the client's DeleteDataContainer; fullDelete is passed unchanged.
	''' </summary>
	Public Function DeleteSnapshot(containerId As String, fullDelete As Boolean) As Integer
		Try
			Return moClient.DeleteDataContainer(containerId, fullDelete)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:DeleteSnapshot", ex)
			Return Nothing
		End Try
	End Function
	Public Function DeletePrintContainer(taskId As String, containerId As String) As Integer
		Try
			Return moClient.DeletePrintContainer(taskId, containerId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:DeletePrintContainer", ex)
			Return Nothing
		End Try
	End Function

	Public Function DeletePrintTask(taskId As String) As Integer
		Try
			Return moClient.DeletePrintTask(taskId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:DeletePrintTask", ex)
			Return Nothing
		End Try
	End Function

	Public Function GetTemplateDetails(templateId As String) As backoffice.api.v1.outputpro.templates.get.Response
		Try
			Return moClient.GetTemplateDetails(templateId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:GetTemplateDetails", ex)
			Return Nothing
		End Try
	End Function

	Public Function PostAllowedTemplates(queryId As String, payload As backoffice.api.v1.outputpro.queries.allowed_templates.post.Request) As Integer
		Try
			Return moClient.PostAllowedTemplates(queryId, payload)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:PostAllowedTemplates", ex)
			Return Nothing
		End Try
	End Function

	Public Function DeleteAllowedTemplates(queryId As String, templateId As String) As Integer
		Try
			Return moClient.DeleteAllowedTemplates(queryId, templateId)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:DeleteAllowedTemplates", ex)
			Return Nothing
		End Try
	End Function


	Protected Function GenerateAuthToken(expiration As Date) As String
		' Only the first configured secret is used, and its Kid goes into the token so the server
		' can pick the matching key. With no secrets, oJWTSecret is Nothing and the member access
		' below throws.
		Dim oJWTSecret = Settings.DBProps.BackofficeJwtSecrets.Secrets.FirstOrDefault

		Return BuildToken(
			New List(Of Claim) From {
				New Claim("nameid", User.UserID),
				New Claim("email", User.EMail),
				New Claim("jti", Guid.NewGuid.ToString.Substring(0, 6)),
				New Claim("usage", "worker"),
				New Claim("kid", oJWTSecret.Kid.ToString)
			},
			expiration,
			oJWTSecret.Secret
		)
	End Function

	''' <summary>
	''' Issuer and audience are derived from Settings.UID. For UID "abc" the issuer is
	''' "abc.ixbeRen" and the audience is "abc.mimevel.live". No not-before time is set.
	''' The secret's UTF-8 bytes form the HMAC-SHA256 key.
	''' </summary>
	Private Shared Function BuildToken(claims As List(Of Claim), expiration As Date, secret As String) As String
		' The positional Nothing is the notBefore argument; expiration becomes the exp claim.
		Dim token = New JwtSecurityToken(
			$"{Settings.UID}.ixbeRen",
			$"{Settings.UID}.mimevel.live",
			claims,
			Nothing,
			expiration,
			New SigningCredentials(New SymmetricSecurityKey(Encoding.UTF8.GetBytes(secret)), SecurityAlgorithms.HmacSha256))

		' Serializes to the compact header.payload.signature form used as the bearer token.
		Return (New JwtSecurityTokenHandler()).WriteToken(token)
	End Function

	Public Async Function ConnectToWebSocket(url As String, onMessage As Action(Of String)) As Task
		Try
			' Exceptions, including a NullReferenceException when no socket client was built, are
			' traced. The returned task then completes normally, so awaiting callers cannot tell
			' that the connection failed.
			Await moSocketClient.ConnectToWebSocketAsync(url, onMessage)
		Catch ex As Exception
			TraceError("clMimevelLiveClient:ConnectToWebSocket", ex)
		End Try
	End Function

End Class
