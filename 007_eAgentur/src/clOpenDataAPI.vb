Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports mimevel
Imports mimevel.apiclient
Imports mimevel.interfaces

''' <summary>interface class for runnning OpenData API</summary>
Public Class clOpenDataAPI
	Inherits APIClient

#Region "Constants, Vars and Props"
	''' <summary>Name of the interface in CRM</summary>
	Public Const INTERFACE_NAME As String = "OpenData"

	''' <summary>ZipFile Mime type</summary>
	Private Const MIME_TYPE_ZIP As String = "application/zip"

	''' <summary>The internal module database object</summary>
	Private mDataBlock As clDataBlock
	Private mLogPrivider As IAPIClientLogger

	''' <summary>settings of the OpenData connection</summary>
	Private OpenDataSettings As clOpenDataSettings

	''' <summary>Authentication token after Auth</summary>
	Private AuthToken As String

	''' <summary>refresh authentication token after Auth</summary>
	Private RefreshToken As String

	''' <summary>Datetime of last authentification</summary>
	Private LastAuth As Date

	''' <summary>is this connection to the hosted OpenData-API</summary>
	Private mbIsMimevelLiveAPI As Boolean
#End Region

#Region "Main interface stuff"
	''' <inheritdoc />
	''' <summary>create instance of apiClient for testing purposes only</summary>
	''' <param name="oDataBlock">the tenants main datablock</param>
	''' <param name="oSettings">Settings object to use</param>
	Public Sub New(oDataBlock As clDataBlock, oSettings As clSettings.clWebSetting)
		MyBase.New(oSettings.GetSettingHashMap(), oSettings.Name)
		mDataBlock = oDataBlock
	End Sub

	''' <summary>create instance of OpenDataAPI based on settings</summary>
	''' <param name="oDataBlock">the tenants main datablock</param>
	''' <param name="oOpenDataSettings">the OpenData settings to use</param>
	Friend Sub New(oDataBlock As clDataBlock, oOpenDataSettings As clOpenDataSettings)
		_partnerName = oOpenDataSettings.OpendataOwner
		mDataBlock = oDataBlock
		OpenDataSettings = oOpenDataSettings
		baseUrl = oOpenDataSettings.WebServerAddress
	End Sub

	''' <inheritdoc />
	Public Overrides ReadOnly Property InterfaceName As String
		Get
			Return INTERFACE_NAME
		End Get
	End Property


	''' <inheritdoc />
	Public Overrides ReadOnly Property LogProvider As IAPIClientLogger
		Get
			' Created on first access. SetLogProvider must run before that to replace it.
			If mLogPrivider Is Nothing Then
				mLogPrivider = New clInterfaceLog(mDataBlock)
			End If
			Return mLogPrivider
		End Get
	End Property


	''' <summary>allows a test-provider to be set</summary>
	Friend Sub SetLogProvider(oProvider As IAPIClientLogger)
		mLogPrivider = oProvider
	End Sub
#End Region

#Region "common API Methods"
	''' <summary>Authenticate against the OpenData Webapplication</summary>
	<APIClientRequest("POST", "auth", "application/json", RequestLogLevel.MinimalOnly)>
	Friend Sub Authenticate()
		' Missing user or password returns without a token and without error. AddAuthToRequest
		' then throws "No AuthToken Set" instead.
		If mdTools.IsEmpty(OpenDataSettings.User) OrElse mdTools.IsEmpty(OpenDataSettings.Password) Then
			Return
		End If

		Dim infoBeforeLogin As String = URL
		Try
			If mbIsMimevelLiveAPI Then
				' For the live service the login call goes to the root in front of
				' "opendata/", e.g. a base ending in "/api/v1/opendata/" sends "login" to the
				' one ending in "/api/v1/". baseUrl is set back to the saved value on success
				' and in the Catch, so later requests keep the full base.
				baseUrl = infoBeforeLogin.Substring(0, infoBeforeLogin.IndexOf("opendata/"))
			End If
			' Only the first argument carries the real password. The second is the same model
			' with the password replaced by a placeholder.
			Dim oAuthResponse = mdOpenData.DeSerializeFromJson(Of clOpenDataAuthResponseModel)(
				APIClientRequest.Get(Me).FetchString(
					SerializeObjectToJson(New clOpenDataAuthRequestModel(OpenDataSettings.User, OpenDataSettings.Password)),
					SerializeObjectToJsonString(New clOpenDataAuthRequestModel(OpenDataSettings.User, "xxxxxxxxxxx")),
					If(mbIsMimevelLiveAPI, "login", "auth")))
			' Both response shapes are accepted: the nested data.accessToken wins, and the
			' flat token is used when data or its token is missing. The refresh token is read
			' the same way.
			AuthToken = mdTools.Coalesce(oAuthResponse.data?.accessToken, oAuthResponse.token)
			RefreshToken = mdTools.Coalesce(oAuthResponse.data?.refreshToken, oAuthResponse.refreshToken)
			baseUrl = infoBeforeLogin

		Catch ex As Exception
			baseUrl = infoBeforeLogin
			Throw
		End Try
	End Sub

	''' <summary>Uploads data to OpenData (Spooler function)</summary>
	''' <param name="oIdentifier">id of the datarow that holds/references the data</param>
	''' <param name="oRelation">Interface relation data for the data to submit</param>
	''' <param name="riSpooler">id of the spool record being processed (optional)</param>
	''' <returns>interface submission result object</returns>
	<APISpoolerMethod(Caller:="ExportData", MaxTrials:=5)>
	Public Function SubmitData(oIdentifier As clRowIdentifier, oRelation As clInterfaceRelation, riSpooler As clRowIdentifier) As clInterfaceSpooler.clInterfaceSpoolerResponse
		Dim oResult As New clInterfaceSpooler.clInterfaceSpoolerResponse


		If oIdentifier Is Nothing Then
			oResult.Success = False
			oResult.Details = "No TargetIdentifier submitted"
			oResult.Status = "500 Wrong Target"

			Return oResult
		End If


		Dim strXML As String = ""
		Dim arrData() As Byte
		' Only these tables are exported. Any other table returns a failed response without a
		' request.
		Select Case oIdentifier.TableID
			Case "10",
					"50",
					"20",
					"14"

				' strXML is passed to ExportData and then handed on as the readable copy of
				' the uploaded ZIP.
				Dim oExportCommon As New clInvestmentData(mDataBlock, OpenDataSettings.SettingName)
				arrData = oExportCommon.ExportData(New List(Of clRowIdentifier) From {oIdentifier}, strXML, False, Nothing, Nothing)
			Case Else
				oResult.Success = False
				oResult.Details = "Wrong TargetTable " & oIdentifier.TableID
				oResult.Status = "500 Wrong TargetTable"

				Return oResult

		End Select

		Try
			Dim strResult As String = SubmitOpenDataZip(arrData, oRelation, strXML, riSpooler)


			oResult.Details = strResult
			oResult.Status = "901 Exported"
			oResult.Success = True

		Catch httpException As APIClientException
			oResult.Details = httpException.Response
			oResult.Status = httpException.StatusCode & " Error"
			oResult.Details = httpException.Message
			oResult.Success = False
		End Try

		Return oResult
	End Function


	''' <summary>Notifies Compliance-Flag to OpenData (Spooler function)</summary>
	''' <param name="oIdentifier">id of the datarow that holds/references the data</param>
	''' <param name="oRelation">Interface relation data for the data to submit</param>
	''' <param name="riSpooler">id of the spool record being processed (optional)</param>
	''' <returns>interface submission result object</returns>
	<APISpoolerMethod(Caller:="NotifyCompliance", MaxTrials:=5)>
	Public Function NotifyCompliance(oIdentifier As clRowIdentifier, oRelation As clInterfaceRelation, riSpooler As clRowIdentifier) As clInterfaceSpooler.clInterfaceSpoolerResponse
		Return NotifyCompliance_int(oIdentifier, oRelation, riSpooler, False)
	End Function

	''' <summary>Notifies Compliance-Flag to OpenData with Sync check (Spooler function)</summary>
	''' <param name="oIdentifier">id of the datarow that holds/references the data</param>
	''' <param name="oRelation">Interface relation data for the data to submit</param>
	''' <param name="riSpooler">id of the spool record being processed (optional)</param>
	''' <returns>interface submission result object</returns>
	<APISpoolerMethod(Caller:="NotifyComplianceWithSyncCheck", MaxTrials:=5)>
	Public Function NotifyComplianceWithSyncCheck(oIdentifier As clRowIdentifier, oRelation As clInterfaceRelation, riSpooler As clRowIdentifier) As clInterfaceSpooler.clInterfaceSpoolerResponse
		Return NotifyCompliance_int(oIdentifier, oRelation, riSpooler, True)
	End Function


	''' <param name="oIdentifier">id of the datarow that holds/references the data</param>
	''' <param name="oRelation">Interface relation data for the data to submit</param>
	''' <param name="riSpooler">id of the spool record being processed (optional)</param>
	''' <param name="bCheckSync">True if sync state should be checked before submission</param>
	''' <returns>interface submission result object</returns>
	Private Function NotifyCompliance_int(oIdentifier As clRowIdentifier, oRelation As clInterfaceRelation, riSpooler As clRowIdentifier, bCheckSync As Boolean) As clInterfaceSpooler.clInterfaceSpoolerResponse
		Dim oResult As New clInterfaceSpooler.clInterfaceSpoolerResponse


		If oIdentifier Is Nothing Then
			oResult.Success = False
			oResult.Details = "No TargetIdentifier submitted"
			oResult.Status = "500 Wrong Target"

			Return oResult
		End If
		Try
			' The single id is wrapped in an array so the list overload with the sync flag can
			' be used.
			Dim strResult As String = NotifyComplianceData(New clRowIdentifier() {oIdentifier}, bCheckSync)


			oResult.Details = strResult
			oResult.Status = "901 Compliance notified"
			oResult.Success = True

		Catch httpException As APIClientException
			oResult.Details = httpException.Response
			oResult.Status = httpException.StatusCode & " Error"
			oResult.Details = httpException.Message
			oResult.Success = False
		End Try

		Return oResult
	End Function

#End Region

#Region "OpenData Specific API Methods"

	<APIClientRequest("PATCH", "frontdesk/contract/{key}", "application/json", AuthNeeded:=True)>
	Public Function FrontdeskPatchContract(oId As clRowIdentifier, oData As clOpenDataContractPatchRequestModel) As String
		Dim oRel As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oId, INTERFACE_NAME, OpenDataSettings.SettingName)
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me, oRel)
		' The relation and its ExtID are used without a fallback, unlike CancelContract.
		oApiRequest.AddPathParam("key", oRel.ExtID)
		Dim strResult As String = oApiRequest.FetchString(Me.SerializeObjectToJson(oData), Me.SerializeObjectToJsonString(oData))
		' Submitted is stamped and saved only after the request returned, so a failed PATCH
		' leaves the relation unchanged. The PUT methods below never stamp it.
		oRel.Submitted = System.DateTime.Now
		oRel.Save()
		Return strResult
	End Function

	<APIClientRequest("PUT", "frontdesk/contract/{key}/paymentrequest", "application/json", AuthNeeded:=True)>
	Public Function FrontdeskPutPaymentRequest(oId As clRowIdentifier, oData As clOpenDataContractPaymentRequestRequestModel) As String
		Dim oRel As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oId, INTERFACE_NAME, OpenDataSettings.SettingName)
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me, oRel)
		oApiRequest.AddPathParam("key", oRel.ExtID)
		Return oApiRequest.FetchString(Me.SerializeObjectToJson(oData), Me.SerializeObjectToJsonString(oData))
	End Function

	<APIClientRequest("PUT", "frontdesk/contract/{key}/paymentreceived", "application/json", AuthNeeded:=True)>
	Public Function FrontdeskPutPaymentReceived(oId As clRowIdentifier, oData As clOpenDataContractPaymentReceivedRequestModel) As String
		Dim oRel As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oId, INTERFACE_NAME, OpenDataSettings.SettingName)
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me, oRel)
		oApiRequest.AddPathParam("key", oRel.ExtID)
		Return oApiRequest.FetchString(Me.SerializeObjectToJson(oData), Me.SerializeObjectToJsonString(oData))
	End Function

	<APIClientRequest("PUT", "frontdesk/contract/{key}/share", "application/json", AuthNeeded:=True)>
	Public Function FrontdeskPutShare(oId As clRowIdentifier, oData As clOpenDataContractShareRequestModel) As String
		Dim oRel As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oId, INTERFACE_NAME, OpenDataSettings.SettingName)
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me, oRel)
		oApiRequest.AddPathParam("key", oRel.ExtID)
		Return oApiRequest.FetchString(Me.SerializeObjectToJson(oData), Me.SerializeObjectToJsonString(oData))
	End Function


	''' <summary>Requests Contract-Data from OpenData</summary>
	''' <param name="strType">Type of ressource (contract | vt | customer)</param>
	''' <param name="strKey">Key of data to request</param>
	''' <param name="oOpenDataFormat">Format to request</param>
	''' <returns>Datablock from Webserver</returns>
	''' <remarks>Will return a ZIP-File Containing the ordered data</remarks>
	<APIClientRequest("GET", "/export/{type}/{key}", MIME_TYPE_ZIP, AuthNeeded:=True)>
	Public Function RequestData(strType As String, strKey As String, Optional oOpenDataFormat As clOpenDataSettings.enOpendataExportFormat = clOpenDataSettings.enOpendataExportFormat.XML) As Byte()
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me)
		oApiRequest.AddPathParam("type", strType)
		oApiRequest.AddPathParam("key", strKey)
		' The enum member name is sent as the format value, XML by default.
		oApiRequest.AddQueryParam("format", oOpenDataFormat.ToString, False)
		Return oApiRequest.FetchBinary()
	End Function

	''' <summary>Submits OpenData-XML as ZIP to the OpenData web app</summary>
	''' <param name="arrData">Data to be zipped and sent</param>
	''' <param name="strData">Readable file-contents</param>
	''' <returns>Result received from web app</returns>
	<APIClientRequest("POST", "/import", MIME_TYPE_ZIP, AuthNeeded:=True)>
	Public Function SubmitOpenDataZip(arrData As Byte(), oRelation As clInterfaceRelation, strData As String, Optional riSpooler As clRowIdentifier = Nothing) As String
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me, oRelation)
		' A missing spool record gives a Nothing id.
		oApiRequest.SetSpoolerId(riSpooler?.Key)
		Return oApiRequest.FetchString(arrData, strData)
	End Function

	''' <summary>Notifies the user a Contract has been cancelled</summary>
	''' <param name="oContract">Contract to cancel</param>
	Public Function CancelContract(oContract As clContract, strReason As String) As String
		Return CancelContract(oContract.Identifier, strReason)
	End Function

	''' <summary>Notifies the user a Contract has been cancelled</summary>
	''' <param name="oContractId">Contract to cancel</param>
	<APIClientRequest("POST", "/backoffice/contract/{contractkey}/cancellationrequest", "application/json", AuthNeeded:=True)>
	Public Function CancelContract(oContractId As clRowIdentifier, strReason As String) As String
		Dim strExtID As String = oContractId.WebFullID
		Dim oInterfaceRelation As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oContractId, INTERFACE_NAME, OpenDataSettings.SettingName)
		' Without a relation or with an empty ExtID the contract's own WebFullID is used as
		' the key.
		If oInterfaceRelation IsNot Nothing AndAlso mdTools.IsNotEmpty(oInterfaceRelation.ExtID) Then
			strExtID = oInterfaceRelation.ExtID
		End If
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me, oInterfaceRelation)
		oApiRequest.AddPathParam("contractkey", strExtID)
		Return oApiRequest.FetchString(Me.SerializeObjectToJson(New clOpenDataCancelContractRequestModel(strReason)), Me.SerializeObjectToJsonString(New clOpenDataCancelContractRequestModel(strReason)))
	End Function

	''' <summary>Requests Compliance-Data from OpenData</summary>
	''' <param name="strEntity">Ressource (customers | contracts | portfolios)</param>
	''' <param name="strKey">Key of data to request</param>
	''' <param name="oOpenDataFormat">Format to request</param>
	''' <returns>Datablock from Webserver</returns>
	''' <remarks>Will return a ZIP-File Containing the ordered data</remarks>
	<APIClientRequest("GET", "/compliance/{entity}/{key}", MIME_TYPE_ZIP, AuthNeeded:=True)>
	Public Function RequestComplianceData(strEntity As String, strKey As String, Optional oOpenDataFormat As clOpenDataSettings.enOpendataExportFormat = clOpenDataSettings.enOpendataExportFormat.XML) As Byte()
		Dim oApiRequest As APIClientRequest = APIClientRequest.Get(Me)
		oApiRequest.AddPathParam("entity", strEntity)
		oApiRequest.AddPathParam("key", strKey)
		oApiRequest.AddQueryParam("format", oOpenDataFormat.ToString, False)
		Return oApiRequest.FetchBinary()
	End Function

	''' <summary>Requests Compliance-Data from OpenData in given format</summary>
	''' <param name="strKey">Key to request data for</param>
	''' <param name="oOpenDataFormat">Format to request</param>
	''' <returns>Datablock from Webserver</returns>
	''' <remarks>Will return a ZIP-File Containing the ordered data</remarks>
	Public Function RequestComplianceData(strKey As String, Optional oOpenDataFormat As clOpenDataSettings.enOpendataExportFormat = clOpenDataSettings.enOpendataExportFormat.XML) As String
		' This calls the export endpoint (RequestData) with the CP entity, not the compliance
		' endpoint.
		Dim oData As Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(New IO.MemoryStream(RequestData(xtbl.CP.Table.Entity, strKey, oOpenDataFormat)), Nothing)
		Dim strRet As String = ""
		'This should only be ONE element, so return the first known-to-us file-format
		For Each oFile In oData
			If oFile.Key.EndsWithCI(".xml") Then
				strRet = System.Text.Encoding.UTF8.GetString(oFile.Value)
				Exit For
			End If
			If oFile.Key.EndsWithCI(".json") Then
				strRet = System.Text.Encoding.UTF8.GetString(oFile.Value)
				Exit For
			End If
		Next

		Return strRet
	End Function

	''' <summary>Sends ComplianceConfirmation for a list of VT/KU/Contracts</summary>
	''' <param name="colIDs">Keys to notify</param>
	Public Function NotifyComplianceData(colIDs As IEnumerable(Of clRowIdentifier)) As String
		' Ids are sent one by one. The first exception stops the loop, and earlier ids stay
		' notified. The result is "ok" whatever the server answered, and also for an empty
		' list.
		For Each oId As clRowIdentifier In colIDs
			NotifyComplianceData(oId)
		Next
		Return "ok"
	End Function


	''' <summary>Sends ComplianceConfirmation for a list of VT/KU/Contracts</summary>
	''' <param name="colIDs">Keys to notify</param>
	Public Function NotifyComplianceData(colIDs As IEnumerable(Of clRowIdentifier), bCheckComplianceSync As Boolean) As String
		For Each oId As clRowIdentifier In colIDs
			NotifyComplianceData(oId, bCheckComplianceSync)
		Next
		Return "ok"
	End Function

	''' <summary>Sends ComplianceConfirmation for the given VT/KU/Contracts</summary>
	''' <param name="oId">Id to notify</param>
	Public Function NotifyComplianceData(oId As clRowIdentifier) As String
		Return NotifyComplianceData(oId, False)

	End Function

	''' <summary>Sends ComplianceConfirmation for a VT/KU/Contracts</summary>
	''' <param name="oId">Id to notify</param>
	''' <param name="bCheckComplianceSync">Whether the Compliance-Data should be synced before submitting the data</param>
	<APIClientRequest("POST", "callback/compliance", "application/json")>
	Public Function NotifyComplianceData(oId As clRowIdentifier, bCheckComplianceSync As Boolean) As String
		' Table 50 is exported by SubmitData but rejected here. Only 14, 10 and 20 have a
		' field in the callback payload.
		If Not (oId.TableID.IsAnyOf("14", "10", "20")) Then
			Throw New clOpenDataException("Wrong TableID")
		End If
		'Get Interface-Relation
		Dim oRelation As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oId, INTERFACE_NAME, OpenDataSettings.SettingName)
		Dim strEndpointPart As String = ""
		' Hosted partners use the endpoint from the attribute. Everyone else sends to the
		' configured ComplianceEndpoint, handed over as the third FetchString argument.
		If Not OpenDataSettings.MimevelOpendataPartner Then
			strEndpointPart = OpenDataSettings.ComplianceEndpoint
		End If

		Dim oComplianceSubmit As clOpenDataComplianceCallBackRequestModel = Nothing
		If oRelation IsNot Nothing AndAlso mdTools.IsNotEmpty(oRelation.ExtID) Then
			' Counts CP rows of the target where 14900 is True or 14901 is empty. Any such row
			' stops the notification with status 450 before anything is sent.
			If bCheckComplianceSync Then
				Dim oSQL As New clSQLQueryNew(oRelation.Target.Table, enSqlFlags.None)
				oSQL.From.AddTable(xtbl.CP.Table, JOIN_TYPE.INNER_JOIN)
				oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("14000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
				oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRelation.Target))
				Dim oOrFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
				oOrFilter.AddSimplePart("14900", True)
				oOrFilter.AddSimplePart("14901", Nothing)

				oSQL.Where.Parts.Add(oOrFilter)
				Dim iCount = mDataBlock.GetDataEngine.GetIntFromQuery(oSQL, False, Nothing)
				If iCount > 0 Then
					Throw New APIClientException(_TF("Compliance-data of target {0} is not synced", oRelation.Target.FullID), Nothing, 450, Nothing, Nothing)
				End If
			End If

			oComplianceSubmit = New clOpenDataComplianceCallBackRequestModel(oId, oRelation.ExtID, mdGlobals.Settings.UID)
		Else
			' Without a usable relation only table 14 builds a payload. Its own WebFullID is
			' sent as the key, and the request is bound to the relation of the KU (14610) or,
			' when that is empty, of the VT (14620/14720).
			If oId.TableID = "14" Then
				Dim oRecord As clRowData = mDataBlock.QueryRow(oId, False)

				If bCheckComplianceSync Then
					If bCheckComplianceSync Then
						Dim oSQL As New clSQLQueryNew(xtbl.CP.Table, enSqlFlags.None)
						oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField("14000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
						oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oId))
						Dim oOrFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
						oOrFilter.AddSimplePart("14900", True)
						oOrFilter.AddSimplePart("14901", Nothing)

						oSQL.Where.Parts.Add(oOrFilter)
						Dim iCount = mDataBlock.GetDataEngine.GetIntFromQuery(oSQL, False, Nothing)
						' Status 451 (not 450) marks a sync failure on the CP record itself,
						' found without a relation.
						If iCount > 0 Then
							Throw New APIClientException(_TF("Compliance-data {0} is not synced", oId.FullID), Nothing, 451, Nothing, Nothing)
						End If
					End If
				End If
				If Not oRecord.FieldData("14610", Nothing).Empty Then
					oRelation = clInterfaceRelation.GetRelation(mDataBlock, New clRowIdentifier(oRecord.FieldData("14610", Nothing).ValueString, xtbl.KU.Table), INTERFACE_NAME, OpenDataSettings.SettingName)
				Else
					oRelation = clInterfaceRelation.GetRelation(mDataBlock, New clRowIdentifier(oRecord.FieldData("14620", Nothing).ValueString, oRecord.FieldData("14720", Nothing).ValueString, xtbl.VT.Table), INTERFACE_NAME, OpenDataSettings.SettingName)
				End If

				oComplianceSubmit = New clOpenDataComplianceCallBackRequestModel(oId, oId.WebFullID, mdGlobals.Settings.UID)
			End If
		End If


		Dim oApi As APIClientRequest = APIClientRequest.Get(Me, oRelation)
		Return oApi.FetchString(SerializeObjectToJson(oComplianceSubmit), SerializeObjectToJsonString(oComplianceSubmit), strEndpointPart)
	End Function
#End Region

#Region "Internal stuff"
	''' <inheritdoc />
	''' <summary>Initializes the API class</summary>
	''' <param name="oSettings">altnernate settings array</param>
	''' <param name="strPartnerName">name of the partner API</param>
	Protected Overrides Sub Init(oSettings As Dictionary(Of String, Object), strPartnerName As String)
		OpenDataSettings = New clOpenDataSettings(mDataBlock, strPartnerName)
		baseUrl = OpenDataSettings.WebServerAddress
		' Exactly one trailing slash is kept, so a base ending in "//" ends in "/" afterwards.
		' FixUrl relies on this, so the trim must come before it.
		baseUrl = baseUrl.TrimEnd("/"c) & "/"
		_partnerName = strPartnerName
		If (OpenDataSettings.MimevelOpendataPartner) Then
			FixUrl()
		End If
	End Sub

	Private Sub FixUrl()
		If mdTools.IsEmpty(URL) Then
			Return
		End If

		' Brings a hosted-partner base to end in "OpenData/api/v1/". For example a base ending
		' in "/OpenData/" gets "api/v1/" appended, and any other base ending in "/" gets
		' "OpenData/api/v1/". Only the live form is matched case-insensitively; the other
		' suffixes must match case exactly.
		If URL.EndsWithCI("api/v1/opendata/") Then
			mbIsMimevelLiveAPI = True
		ElseIf Not URL.EndsWith("OpenData/api/v1/") Then
			If URL.EndsWith("OpenData/api/") Then
				baseUrl = URL & "v1/"
			ElseIf URL.EndsWith("OpenData/") Then
				baseUrl = URL & "api/v1/"
			ElseIf URL.EndsWith("/"c) Then
				baseUrl = URL & "OpenData/api/v1/"
			End If
		End If
	End Sub

	''' <inheritdoc />
	''' <summary>uses the token to auth for each request</summary>
	''' <param name="oRequest">Request tp fp auth</param>
	Public Overrides Sub AddAuthToRequest(oRequest As WebRequest)
		MyBase.AddAuthToRequest(oRequest)
		' The token is fetched lazily on the first authenticated request. The second check
		' catches a login that returned no token, including missing credentials.
		If mdTools.IsEmpty(AuthToken) Then
			Authenticate()
		End If

		If mdTools.IsEmpty(AuthToken) Then
			Throw New clOpenDataException(_T("OpenDataAPI No AuthToken Set", Nothing))
		End If
		oRequest.Headers.Add("Authorization", "Bearer " & AuthToken)
	End Sub

	''' <summary>Adds the OpenData Ownjer to the Request</summary>
	''' <param name="colHeaders">The headers to add</param>
	Public Overrides Sub AddHeadersToRequest(colHeaders As Dictionary(Of String, String), colLogHeaders As List(Of LogHeader))
		MyBase.AddHeadersToRequest(colHeaders, colLogHeaders)
		' The owner header goes on every request and is mirrored into the log headers.
		colHeaders.Add("OPENDATA-OWNER", OpenDataSettings.OpendataOwner)
		colLogHeaders.Add(New LogHeader("OPENDATA-OWNER", OpenDataSettings.OpendataOwner))
		' The license header is added only for the hosts matched here or a local http address.
		If URL.ContainsCI(".vendor.example") OrElse URL.ContainsCI("http://localhost:") Then
			colHeaders.Add("MIMEVEL-LICENSE-KEY", OpenDataSettings.OpendataOwner & "-OpenData")
			colLogHeaders.Add(New LogHeader("MIMEVEL-LICENSE-KEY", OpenDataSettings.OpendataOwner & "-OpenData"))
		End If

	End Sub


	''' <inheritdoc />
	Public Overrides Sub CheckAndRenewAuth()
		' Authenticates when there is no token or the last one is more than 5 minutes old.
		' LastAuth is only set here, so a token fetched through AddAuthToRequest leaves
		' LastAuth at its default and the next call here authenticates again.
		If mdTools.IsEmpty(AuthToken) Then
			Authenticate()
			LastAuth = DateTime.Now
		ElseIf LastAuth.AddMinutes(5) < DateTime.Now Then
			Authenticate()
			LastAuth = DateTime.Now
		End If

	End Sub

	''' <inheritdoc />
	''' <summary>Checks if the Interface is openbly available</summary>
	Public Overrides Function IsAvailable() As Boolean
		For Each oSetting In clSettings.clWebSettings.GetWebSettingsOfCategory(InterfaceName)
			' Available as soon as one OpenData web setting is not skipped and has both an
			' address and a password. The user name is not checked here, though Authenticate
			' needs it.
			If Not mdTypes.MakeBool(oSetting.GetSetting("skip")) AndAlso
					mdTools.IsNotEmpty(mdTypes.MakeText(oSetting.GetSetting("webServerAddress"))) AndAlso
					mdTools.IsNotEmpty(mdTypes.MakeText(oSetting.GetSetting("password"))) Then
				Return True
			End If
		Next
		Return False
	End Function
#End Region

#Region "internal classes"
	Public Class clOpenDataAuthRequestModel

		Public Sub New()
		End Sub

		''' <summary>
		''' Both credential pairs carry the same values, so the login body fits either field
		''' naming.
		''' </summary>
		Public Sub New(strClientId As String, strClientSecret As String)
			clientId = strClientId
			clientSecret = strClientSecret
			user = strClientId
			pass = strClientSecret
		End Sub

		Public Property clientId As String

		Public Property clientSecret As String

		Public Property user As String

		Public Property pass As String
	End Class

	Public Class clOpenDataAuthResponseModel

		Public Property status As Int32

		Public Property message As String

		Public Property token As String

		Public Property refreshToken As String

		Public Property data As clOpenDataAuthResponseDataModel
	End Class

	''' <summary>
	''' Public fields rather than properties. Filled only when the server nests the tokens under
	''' "data".
	''' </summary>
	Public Class clOpenDataAuthResponseDataModel
		Public accessToken As String
		Public refreshToken As String
	End Class
	Public Class clOpenDataContractPatchRequestModel

		Public Property status As String
		Public Property customfields() As clOpenDataCustomFieldRequestModel()
	End Class
	Public Class clOpenDataContractPaymentRequestRequestModel

		Public Property amount As Double

		Public Property currency As String

		Public Property purpose As String

		Public Property iban As String

		Public Property bic As String

		Public Property bank As String

		Public Property recipient As String

		Public Property paymentTerm As String

	End Class
	Public Class clOpenDataContractPaymentReceivedRequestModel

		Public Property valutadate As Date

		Public Property amount As Double

		Public Property currency As String

		Public Property type As String
		Public Property customfields() As clOpenDataCustomFieldRequestModel()
	End Class
	Public Class clOpenDataContractShareRequestModel

		Public Property price As Double

		Public Property valutadate As DateTime

		Public Property transactiondate As DateTime

		Public Property bookingdate As DateTime

		Public Property paymentCurrency As String

		Public Property transactionId As String

		Public Property shareType As String

		Public Property units As Double

		Public Property grossamount As Double

		Public Property netamount As Double

		Public Property restamount As Double

		Public Property portfolio As clOpenDataSharePortfolioModel

		Public Property wallet As clOpenDataShareWalletModel

		Public Property fees() As clOpenDataShareFeeModel()

		Public Property customfields() As clOpenDataCustomFieldRequestModel()

	End Class


	Public Class clOpenDataSharePortfolioModel

		Public Property portfolionumber As String

		Public Property bankcode As String

		Public Property bic As String

		Public Property bankname As String
	End Class

	Public Class clOpenDataShareWalletModel

		Public Property walletAddress As String

		Public Property blockchain As String

		Public Property shortcut As String
	End Class

	Public Class clOpenDataShareFeeModel

		Public Property type As String

		Public Property [date] As DateTime

		Public Property amount As Double

		Public Property currency As String

		Public Property desc As String
	End Class
	Public Class clOpenDataCancelContractRequestModel

		Public Sub New()
		End Sub

		Public Sub New(strReason As String)
			reason = strReason
		End Sub

		Public Property reason As String
	End Class

	Public Class clOpenDataComplianceCallBackRequestModel

		Public Sub New()
		End Sub
		''' <summary>
		''' Exactly one of keys, customers or contracts is set, depending on the table. The
		''' other two stay Nothing, and any other table throws.
		''' </summary>
		Public Sub New(oId As clRowIdentifier, strExtId As String, strPartnerId As String)
			type = oId.Table.Entity
			Me.partnerId = strPartnerId
			Select Case oId.TableID
				Case "10"
					customers = New String() {strExtId}
				Case "20"
					contracts = New String() {strExtId}
				Case "14"
					keys = New String() {strExtId}
				Case Else
					Throw New clOpenDataException(_TF("Wrong Table for compliance {0}", oId.TableID))
			End Select
		End Sub

		Public Property type As String

		Public Property partnerId As String

		Public Property keys As String()
		Public Property customers As String()
		Public Property contracts As String()

	End Class

	Public Class clOpenDataCustomFieldRequestModel
		Sub New()
		End Sub
		Sub New(strName As String, strValue As String)
			name = strName
			value = strValue
		End Sub
		Public Property name As String
		Public Property value As String
	End Class
#End Region


End Class
