' Wraps calls to outside web services: wallet creation and private-key removal through the
' middleware blockchain API, download of a support-agent CSV list and of public reference tables,
' generic HTTP fetching, and document signing through the middleware. The Fetch overloads form a
' chain: string-method variants map to an HttpMethod, the byte-array FetchData sends the request,
' and the String and Json variants decode UTF-8 and parse it. The public-data download gives each
' sync task a callback that imports rows and tracks the newest server replication date, and a
' TaskFinished handler stores that date as the next starting point. Option Compare Text makes the
' = comparisons and Select Case in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Mime.MediaTypeNames
Imports System.ServiceModel.Security
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports eAgentur.xtbl
Imports Newtonsoft.Json.Linq
Imports mimevel.common.Exceptions
Imports mimevel.common.Globals
Imports mimevel.interfaces

Partial Public Module mdEService

	Public Function CreateEthereumWallet(strPWD As String) As String
		Return CreateWallet("ethereum", strPWD)
	End Function

	Public Function CreateRopstenWallet(strPWD As String) As String
		Return CreateWallet("ropsten", strPWD)
	End Function

	''' <summary>
	''' Posts {"walletpwd": ...} to the chain's createWallet action and returns
	''' data.result.walletAddress only when both the outer ok flag and data.result.success are true;
	''' every other outcome reaches the exception at the end.
	''' </summary>
	Public Function CreateWallet(ByVal strChain As String, strPWD As String) As String

		Dim oRequest As JObject = New JObject(New JProperty("walletpwd", strPWD))
		Dim oResult As JObject = JObject.Parse(MakeText(ExecuteMwApiMethod("action/blockchain/" & strChain & "/createWallet", Encoding.UTF8.GetBytes(oRequest.ToString), "Application/json")))
		If MakeBool(oResult.GetValue("ok")) Then
			Dim oResponse As JObject = oResult.GetValue("data")
			Dim oData As JObject = oResponse.GetValue("result")
			Dim blnSuccess As Boolean = MakeBool(oData.GetValue("success"))
			If blnSuccess Then
				Return MakeText(oData.GetValue("walletAddress"))
			End If
		End If
		Throw New MimevelException("Wallet konnte nicht erstellt werden.")
	End Function

	Public Function LockEthereumWallet(strWallet As String) As Boolean
		Return LockWalletAddress("ethereum", strWallet)
	End Function

	Public Function LockRopstenWallet(strWallet As String) As Boolean
		Return LockWalletAddress("ropsten", strWallet)
	End Function

	''' <summary>
	''' Unlike CreateWallet, a reply with ok true but success false returns False rather than
	''' throwing; only ok false raises the exception.
	''' </summary>
	Public Function LockWalletAddress(ByVal strChain As String, ByVal strWalletAddress As String) As Boolean

		Dim oRequest As JObject = New JObject(New JProperty("walletAddress", strWalletAddress))
		Dim oResult As JObject = JObject.Parse(MakeText(ExecuteMwApiMethod("action/blockchain/" & strChain & "/deletePrivateKey", Encoding.UTF8.GetBytes(oRequest.ToString), "Application/json")))
		If MakeBool(oResult.GetValue("ok")) Then
			Dim data As JObject = oResult.GetValue("data")
			Dim oResponse As JObject = data.GetValue("result")
			Dim blnSuccess As Boolean = MakeBool(oResponse.GetValue("success"))
			Return blnSuccess
		Else
			Throw New MimevelException($"Vom Wallet {strWalletAddress} konnte der private Key nicht gelöscht werden.")
		End If

	End Function

	''' <summary>
	''' Downloads the agent list as CSV, parses it with the first line as the header, and removes
	''' three columns, so those column names must appear in the downloaded header.
	''' </summary>
	Public Function DownloadMimevelSupportList() As DataTable

		Dim Connection As System.Net.WebClient = CreateWebClient()
		Dim Parser As New clCSVImport

		Dim strResult As String = Encoding.UTF8.GetString(Connection.DownloadData("https://ticket.vendor.example/api/v1/agents/all/?version=3"))
		' Drops everything before the first double quote so the text starts at the first quoted
		' header field; if the reply holds no quote at all, IndexOf gives -1 and Substring throws.
		strResult = strResult.Substring(strResult.IndexOf(""""c))

		' Ggf. UTF-BOM entfernen
		Parser.Data = strResult
		Parser.HasHeader = True
		Parser.AddHashColumns = False
		Parser.Parse(Nothing)

		Dim Results As DataTable = Parser.Recordset
		Results.Columns.Remove(Results.Columns("HASH"))
		Results.Columns.Remove(Results.Columns("Fernwartungsport-Alt"))
		Results.Columns.Remove(Results.Columns("SupportAgentID"))

		Return Results

	End Function

	Public Function DownloadPublicDataFromMimevelServer(oDataBlock As clDataBlock, strCommonTables As String, Optional oProgress As clProgressCallback = Nothing) As String

		' Builds the default sync chain restricted to the DownloadCommon type, using
		' strCommonTables or, via Coalesce, the configured common tables.
		Dim SyncTasks As clSyncSystem.clSyncTaskList = clSyncSystem.clSyncTaskList.GetDefaultSyncChain(oDataBlock, "", "", "", Coalesce(strCommonTables, Settings.DBProps.CommonTables.Value), {clSyncSystem.enSyncType.DownloadCommon}, False, True)
		Dim oSyncSystem As clSyncSystem = New clSyncSystem(oDataBlock, SyncTasks, False)

		' Only tasks whose TableID starts with '0' or equals P6 are pointed at the public-data
		' server below; the = here is case-insensitive under Option Compare Text.
		Dim arrTables = oSyncSystem.oSyncTasks.Where(Function(x) x.TableID.StartsWith("0"c) OrElse x.TableID = "P6").ToArray()
		Dim dtLastDownloadTimes As New Dictionary(Of String, Date)
		For Each oSyncDetail In arrTables

			oSyncDetail.ServerUrl = "https://publicdata-webstack.vendor.example"
			oSyncDetail.Username = "download"
			oSyncDetail.Password = "<PUBLICDATA_PASSWORD>"
			oSyncDetail.Owner = oSyncDetail.Username

			Dim strLastDownloadID As String = "XmlTransfer_PublicData_LastDownload_Table_" & oSyncDetail.TableID
			' Each table keeps its own setting key with the newest replication date from its last
			' download; with no stored value the start is 1 January 1900 local time, so a first
			' run fetches every row.
			Dim dtLastDownload As Date = If(MakedateNullable(Settings.LoadDBSetting(strLastDownloadID, Nothing, True, clSettings.enSettingType.enGlobalSetting), Nothing), New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Local))

			' The anonymous type's properties are mutable and shared by both lambdas below: the
			' import callback raises the date, and the TaskFinished handler reads and saves it.
			Dim oPublicDataInfo = New With {.moTask = oSyncDetail, .mdtNewPublicDataMaxServerReplicationDate = dtLastDownload, .mstrLastPublicDataDownloadParameterKey = strLastDownloadID}

			oSyncDetail.AlternativeImportDataFunction = Function(rdRow)
															' The maximum is taken from the server row before
															' the import step, which may overwrite
															' rdRow.ReplicationDate with the local value; for
															' example, with a stored start S and rows dated A >
															' B > S, the saved value ends at A.
															If rdRow.ReplicationDate > oPublicDataInfo.mdtNewPublicDataMaxServerReplicationDate Then oPublicDataInfo.mdtNewPublicDataMaxServerReplicationDate = rdRow.ReplicationDate
															Return DownloadPublicDataFromMimevelServer_ImportToLocalPublicData(oDataBlock, rdRow)
														End Function
			AddHandler oSyncDetail.TaskFinished, Sub(a As Object, e As clSyncSystem.SyncTaskFinishedEventArgs)

													 ' The handler does not look at the event arguments;
													 ' it saves whatever maximum the callback has reached
													 ' by the time the task finishes.
													 Settings.SaveDBSetting(oPublicDataInfo.mstrLastPublicDataDownloadParameterKey, oPublicDataInfo.mdtNewPublicDataMaxServerReplicationDate, True, clSettings.enSettingType.enGlobalSetting)

												 End Sub
			oSyncDetail.DownloadChangesSince = dtLastDownload

		Next

		Dim SessionLockAction As clSessionInfo.clLockAction = Nothing
		' A sync lock is taken only when a session exists; if LockAction(8) fails, the warning
		' text is returned instead of syncing, and the Finally block still releases the action.
		If SessionInfo IsNot Nothing Then SessionLockAction = SessionInfo.CreateLockAction(oDataBlock.DataEngine, clSessionInfo.enLockAction.enSync, Settings.DBProps.UID.Value, "")
		Try

			If (SessionLockAction IsNot Nothing) AndAlso (Not SessionLockAction.LockAction(8)) Then
				Return SessionLockAction.GetWarnMessage(False, True)
			Else

				If oProgress IsNot Nothing Then
					oProgress.ProgressMax = 100
					AddHandler oSyncSystem.ProgressChanged, AddressOf oProgress.ReportProgress
				End If

				' Assigning to the function name sets the return value while the table-08
				' post-processing below still runs.
				DownloadPublicDataFromMimevelServer = oSyncSystem.DoWorkSync(clSyncSystem.enConflictSolvingStrategy.enDefaultSetting, clSyncSystem.enConflictSolvingStrategy.enDefaultSetting)

				' When table 08 took part, the first row under a sort on field 08901 is read and a
				' config-info update event is raised for it.
				If oSyncSystem.oSyncTasks.Find(Function(oTask) oTask.TableID = "08") IsNot Nothing Then
					Dim oQuery As New clSQLQueryNew(LD.Table, enSqlFlags.None)
					oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("08901", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
					oQuery.MaxRecords = 1
					Dim rdRowData As clRowData = oQuery.GetFirstRowData(oDataBlock)

					If rdRowData IsNot Nothing Then clDataChangeEvent_ConfigHash.CreateConfigInfo(oDataBlock, rdRowData, clDataChangeEventMgr.enChangeEventMessageType.Update)

				End If

			End If

		Catch ex As Exception

			' Any failure is logged and turned into a returned message, so callers receive text
			' rather than an exception.
			LogException("clSyncSystem.DoFullSync", ex)
			Return "DoFullSync fehlgeschlagen" & vbNewLine & ex.ToString

		Finally

			If SessionLockAction IsNot Nothing Then SessionLockAction.ReleaseAction()

		End Try

	End Function

	''' <summary>
	''' Sets the owner to the table default, looks up the local counterpart, and writes only when
	''' fields other than the replication date and the changed flag differ; it returns the local row
	''' as found before any write.
	''' </summary>
	Private Function DownloadPublicDataFromMimevelServer_ImportToLocalPublicData(DataBlock As clDataBlock, rdServerRow As clRowData) As clRowData

		rdServerRow.Owner = rdServerRow.Table.DefaultOwner
		Dim rdLocalRow As clRowData = EvaluateRowDiff(DataBlock, rdServerRow)
		If rdLocalRow.Status = clRowData.enRowStatus.enReady Then
			' Copying the local replication date onto the server row keeps a difference in that
			' date alone from counting as a change in the Diff check below.
			rdServerRow.ReplicationDate = rdLocalRow.ReplicationDate
		Else
			TraceInfo("local row does not yet exist")
		End If

		If Not rdServerRow.Diff(rdLocalRow).Fields.ContainsOnly({rdServerRow.Table.ReplicationDateField, rdServerRow.Table.ChangedField}) Then

			' So, daten sind geändert.
			If rdLocalRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
				' Neuen Satz anlegen
				rdServerRow.Changed = True
				' The owner tag is "<UserID>;publicdata-update", and the user part is empty when
				' no user is signed in.
				clDataEngine.AddNewData_NoChangedFlag_Sync(DataBlock, rdServerRow, $"{User?.UserID};publicdata-update")

			Else
				' Satz updaten
				Dim rdNewRow = rdServerRow.Clone()
				rdNewRow.Changed = True
				Dim strOwner = $"{User?.UserID};publicdata-update"
				DataBlock.GetDataEngine().UpdateData_int(DataBlock, {rdLocalRow}, {rdNewRow}, strOwner, clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, Nothing, Nothing)

			End If

		End If

		Return rdLocalRow

	End Function

	''' <summary>
	''' Maps the method name case-insensitively; any unknown name, as well as GET, becomes
	''' HttpMethod.Get.
	''' </summary>
	Public Function FetchData(strURL As String, Optional strMethod As String = "GET", Optional arrHeader As String()() = Nothing, Optional strPayload As String = Nothing, Optional strContentType As String = "application/json", Optional oErrorHandler As FetchErrorHandler = Nothing) As Byte()

		Dim oMethod As HttpMethod
		Select Case strMethod
			Case "PUT"
				oMethod = HttpMethod.Put
			Case "POST"
				oMethod = HttpMethod.Post
			Case "GET"
				oMethod = HttpMethod.Get
			Case "DELETE"
				oMethod = HttpMethod.Delete
			Case Else
				oMethod = HttpMethod.Get
		End Select

		Return FetchData(strURL, oMethod, arrHeader, strPayload, strContentType, oErrorHandler)

	End Function

	''' <summary>
	''' A Nothing method defaults to GET; header entries are [name, value] pairs, and the client
	''' comes from WebRequestCreatorSite when it is set, otherwise from CreateHttpClient, with 60
	''' passed to either.
	''' </summary>
	Public Function FetchData(strURL As String, oMethod As HttpMethod, Optional arrHeader As String()() = Nothing, Optional strPayload As String = Nothing, Optional strContentType As String = "application/json", Optional oErrorHandler As FetchErrorHandler = Nothing) As Byte()

		Dim requestMessage As New HttpRequestMessage()
		If oMethod Is Nothing Then oMethod = HttpMethod.Get

		requestMessage.Method = oMethod
		requestMessage.RequestUri = New Uri(strURL)

		' A body is attached only when the payload is longer than two characters, so Nothing, ""
		' or "{}" send no content.
		If (strPayload IsNot Nothing) AndAlso (strPayload.Length > 2) Then requestMessage.Content = New StringContent(strPayload, Encoding.UTF8, strContentType)
		If arrHeader IsNot Nothing Then
			For Each oHeader In arrHeader
				requestMessage.Headers.Add(oHeader(0), oHeader(1))
			Next
		End If

		Using oClient As HttpClient = If(WebRequestCreatorSite Is Nothing, CreateHttpClient(60), WebRequestCreatorSite.CreateHttpClient(60))

			' Blocks on the asynchronous send through .Result, so the call waits for the full
			' response on the calling thread.
			Dim oMessage As HttpResponseMessage = oClient.SendAsync(requestMessage).Result

			' With an error handler, every status from 300 up goes to the handler and its result
			' is returned; the checks below apply only when no handler is given.
			If oMessage.StatusCode >= 300 AndAlso oErrorHandler IsNot Nothing Then

				Dim arrPayload As Byte() = oMessage.Content.ReadAsByteArrayAsync().Result

				Return oErrorHandler(oMessage)

			End If

			If oMessage.StatusCode = HttpStatusCode.Unauthorized Then

				Throw New NotAuthorizedException

			End If

			If oMessage.StatusCode = HttpStatusCode.Forbidden Then

				Throw New SecurityAccessDeniedException($"{oMethod} Access to {strURL} was forbidden")

			End If

			' With no handler, 401, 403 and 500 or above throw; other codes such as 3xx or 404
			' fall through and their body is returned like a success.
			If oMessage.StatusCode >= HttpStatusCode.InternalServerError Then

				' Unbekannter Server-Eigenen Fehler
				Throw New WebException($"{oMethod} Access to {strURL}: {oMessage.ReasonPhrase}")

			End If

			Return oMessage.Content.ReadAsByteArrayAsync().Result

		End Using

	End Function

	''' <summary>
	''' This overload has no error-handler parameter, so FetchData runs with its default of Nothing
	''' and status codes map to exceptions.
	''' </summary>
	Public Function FetchDataString(strURL As String, Optional strMethod As String = "GET", Optional arrHeader As String()() = Nothing, Optional strPayload As String = Nothing, Optional strContentType As String = "application/json") As String

		Return Encoding.UTF8.GetString(FetchData(strURL, strMethod, arrHeader, strPayload, strContentType))

	End Function

	Public Function FetchDataString(strURL As String, oMethod As HttpMethod, Optional arrHeader As String()() = Nothing, Optional strPayload As String = Nothing, Optional strContentType As String = "application/json", Optional oErrorHandler As FetchErrorHandler = Nothing) As String

		Return Encoding.UTF8.GetString(FetchData(strURL, oMethod, arrHeader, strPayload, strContentType, oErrorHandler))

	End Function

	Public Function FetchDataJson(strURL As String, Optional strMethod As String = "GET", Optional arrHeader As String()() = Nothing, Optional strPayload As String = Nothing, Optional strContentType As String = "application/json") As JObject

		' JObject.Parse throws when the body is not a JSON object, for example a top-level array.
		Return JObject.Parse(FetchDataString(strURL, strMethod, arrHeader, strPayload, strContentType))

	End Function

	Public Function FetchDataJson(strURL As String, oMethod As HttpMethod, Optional arrHeader As String()() = Nothing, Optional strPayload As String = Nothing, Optional strContentType As String = "application/json") As JObject

		Return JObject.Parse(FetchDataString(strURL, oMethod, arrHeader, strPayload, strContentType))

	End Function

	Public Structure clSMSResult

		Public Enum enSMSError
			Initial = 0
			InvalidRecipient = 10
			NoRecipient = 11
			Duplicate = 12
			RecipientBlocked = 13
			TooLong = 20
			SenderError = 21
			Timeout = 22
		End Enum

		''' <summary>
		''' Parses a provider reply containing "To: &lt;recipient&gt;, Spool-ID: &lt;n&gt;" and
		''' "Status: &lt;n&gt;"; a pattern that does not match yields an empty group value, which is
		''' then passed to MakeLong or MakeInt.
		''' </summary>
		Public Sub New(strResult As String)

			Dim oMatch As Match = Regex.Match(strResult, "To: (.+), Spool-ID:")
			Dim oMatch2 As Match = Regex.Match(strResult, "Spool-ID: ([0-9]+)")
			Dim oMatch3 As Match = Regex.Match(strResult, "Status: ([0-9]+)")
			If oMatch IsNot Nothing Then Recipient = oMatch.Groups(1).Value.Trim
			If oMatch2 IsNot Nothing Then SpoolID = MakeLong(oMatch2.Groups(1).Value)
			If oMatch3 IsNot Nothing Then Status = MakeInt(oMatch3.Groups(1).Value)

		End Sub

		''' <summary>
		''' Initial (0) and any code not listed fall through to the generic unknown-error text.
		''' </summary>
		Public Shared Function GetStatusDesc(nStatus As Integer) As String
			Select Case nStatus

				Case enSMSError.InvalidRecipient
					Return "Empfänger ungültig"
				Case enSMSError.NoRecipient
					Return "Kein Empfänger angegeben"

				Case enSMSError.Duplicate
					Return "Empfänger doppelt angegeben"
				Case enSMSError.RecipientBlocked
					Return "Empfänger gesperrt"
				Case enSMSError.TooLong
					Return "Nachrichtentext zu lang"
				Case enSMSError.SenderError
					Return "Fehler beim Versand"

				Case enSMSError.Timeout
					Return "Zeitüberschreitung"
				Case Else
					Return "Unbekannter Fehler"

			End Select
		End Function

		Public Recipient As String
		Public SpoolID As Long
		Public Status As Integer
	End Structure

	Public Structure clGeoCodeAnswer

		Public Status As Integer

		Public ReadOnly Property Street As String
			Get
				' Trim removes the joining space when either part is empty; for example,
				' "Hauptstr" with an empty number gives "Hauptstr".
				Return (MakeText(StreetName) & " " & MakeText(StreetNumber)).Trim
			End Get
		End Property


		Public StreetName As String
		Public StreetNumber As String
		Public CountryName As String
		Public AdministrativeArea As String
		Public SubAdministrativeArea As String
		Public FullAddress As String
		Public Town As String
		Public Zip As String
		Public Longitude As Double
		Public Latitude As Double


		Public Sub SetCoordinates(ByVal lat As String, ByVal lon As String)

			' Invariant culture makes a dot the decimal separator, so "48.137" parses regardless
			' of system locale; a failed parse sets the field to 0.
			Double.TryParse(lat, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, Latitude)
			Double.TryParse(lon, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, Longitude)

		End Sub

		''' <summary>
		''' Stores town, ZIP, areas, country and coordinates as a new geo entry keyed by the table's
		''' next counter value; street and full address are not stored.
		''' </summary>
		Public Sub Save(DataBlock As clDataBlock)

			With New clGeoDBEntry(DataBlock)
				.Ort = Town
				.PLZ = Zip
				.Bundesland = AdministrativeArea
				.Staat = Country
				.Landkreis = SubAdministrativeArea
				.Laengengrad = Longitude
				.Breitengrad = Latitude
				.Key = .Table.GetCounterValue(DataBlock)
				.Save(DataBlock)
			End With

		End Sub

		Public Country As String

	End Structure

	''' <summary>
	''' Maps the JSON field names of an LEI record onto the fields; only "lei" is marked as
	''' required.
	''' </summary>
	<Runtime.Serialization.DataContract()> Public Class clLEIEntry

		<Runtime.Serialization.DataMember(Name:="lei", IsRequired:=True)> Public LegalEntityID As String
		<Runtime.Serialization.DataMember(Name:="registered_name", IsRequired:=False)> Public Name As String
		<Runtime.Serialization.DataMember(Name:="registered_address_1", IsRequired:=False)> Public Street As String
		<Runtime.Serialization.DataMember(Name:="registered_address_2", IsRequired:=False)> Public Street2 As String
		<Runtime.Serialization.DataMember(Name:="registered_city", IsRequired:=False)> Public Town As String
		<Runtime.Serialization.DataMember(Name:="registered_postal_code", IsRequired:=False)> Public ZIP As String
		<Runtime.Serialization.DataMember(Name:="registered_country_code", IsRequired:=False)> Public Country As String

	End Class

	Public Class clOpenDataException

		Inherits Exception

		Public Sub New(strMsg As String, innerException As Exception)
			MyBase.New(strMsg, innerException)
		End Sub

		Public Sub New(strMsg As String)
			MyBase.New(strMsg)
		End Sub

	End Class

	''' <summary>
	''' Derives from clOpenDataException, so a catch of the base type also receives these.
	''' </summary>
	Public Class clOpenDataExternalException

		Inherits clOpenDataException

		Public Sub New(strMsg As String, innerException As Exception)
			MyBase.New(strMsg, innerException)
		End Sub

		Public Sub New(strMsg As String)
			MyBase.New(strMsg)
		End Sub

	End Class

	Public Class NotAuthorizedException

		Inherits Exception

	End Class

	Friend Async Function SignFileWithMWProxyAsync(arrPayload As Byte(), strBoundary As String) As Task(Of Byte())

		' Appends the multipart boundary parameter only when one is given; otherwise the bare
		' content type is sent.
		Return Await CallEServiceApiAsync(EServiceUri("signDocument"), arrPayload, "multipart/form-data" & If(IsNotEmpty(strBoundary), "; boundary=" & strBoundary, ""))

	End Function

	''' <summary>
	''' Sends to the middleware with a custom Authorization header built from the sync user name, or
	''' the UID when that is empty, the UID as owner, and the URL-encoded password; without a
	''' payload the request keeps its default method.
	''' </summary>
	Friend Async Function CallEServiceApiAsync(strUri As String, arrPayload As Byte(), strContentType As String) As Task(Of Byte())

		Dim strResponse As String = ""
		Try

			Dim strUser As String = If(Not String.IsNullOrEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, Settings.DBProps.UID.Value)
			' TrimStart keeps the path from doubling the slash; for example, "/signDocument"
			' becomes "<server>/eAgenturMW/signDocument".
			Dim strFullUri As String = GetMWServerAddress() & "/eAgenturMW/" & strUri.TrimStart("/"c)
			Dim strAuthorization As String = "Logintype:Poweruser Custom User:" & strUser & " Owner:" & Settings.DBProps.UID.Value & " Password:" & UrlEncode(Settings.DBProps.PWD.Value)

			Dim oRequest As HttpWebRequest = CreateHttpWebRequest(strFullUri)
			oRequest.Headers.Add("Authorization", strAuthorization)
			If arrPayload IsNot Nothing Then
				oRequest.Method = "POST"
				oRequest.ContentType = strContentType
				oRequest.GetRequestStream().Write(arrPayload, 0, arrPayload.Length)
			End If

			Dim oStream As MemoryStream
			Dim oResponse As HttpWebResponse = DirectCast(Await oRequest.GetResponseAsync(), HttpWebResponse)
			oStream = New MemoryStream()
			oResponse.GetResponseStream().CopyTo(oStream)
			Return oStream.ToArray()

		Catch ex As WebException

			' Reads the error body; if it is not JSON the original WebException is rethrown,
			' otherwise the server's message, with details when data is present, becomes a
			' MimevelException.
			Dim strError As String = clInetTransfer.ReadResponse(ex.Response)
			Dim oJson As JObject = TryParseJsonHash(If(IsNotEmpty(strError), strError, "{}"), False)
			If oJson Is Nothing Then Throw

			If oJson("message") IsNot Nothing AndAlso oJson("data") IsNot Nothing Then
				Throw New MimevelException(MakeText(oJson("message")) & _T(" - Details: ", Nothing) & MakeText(oJson("data")))
			End If
			If oJson("message") IsNot Nothing Then
				Throw New MimevelException(MakeText(oJson("message")))
			End If
			Throw New MimevelException(ex.Message & " - " & strResponse)

		End Try

	End Function

End Module
