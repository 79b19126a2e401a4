' Pushes local customer, identification document, wallet and contract records to a Cashlink
' registrar API and stores the remote IDs it gets back. Each public method first checks the table
' IDs of the row identifiers it is given. It then looks up an existing link with
' clInterfaceRelation.GetRelation and calls the API only when no link is found. After a create
' call it stores the returned id with SetRelation, so repeated calls reuse earlier results. Call
' order matters: CreateCustomer must run before CreateEthereumWallet and CreateInvestment,
' CreateInvestment needs the wallet link, and StartCreditInvestment needs the investment link.
Imports mimevel.common.Exceptions
Imports mimevel.common.tracer
Imports mimevel.common.tools

Public Class clCashlinkRegistrar

	Private DataBlock As clDataBlock
	Private moApiClient As mimevel.apiclient.cashlink.CashlinkRegistrarClient
	Private mWebsetting As eAgentur.clSettings.clWebSetting

	Public Sub New(oDataBlock As clDataBlock, oWebSetting As eAgentur.clSettings.clWebSetting)
		DataBlock = oDataBlock
		mWebsetting = oWebSetting
		' The same client instance is passed to every GetRelation and SetRelation call together
		' with the local row.
		moApiClient = GetRestClient(Of mimevel.apiclient.cashlink.CashlinkRegistrarClient)(oWebSetting)
	End Sub

	''' <summary>
	''' Shows the intended sequence: customer first, then a wallet from the contract's depot bank
	''' account, then the investment with the signed subscription file.
	''' </summary>
	Private Sub SampleCode()
		'get Client
		Dim xws As New clRowIdentifier("V100001", "mireRa", xtbl.VT.Table)
		Dim oWebSetting = clSettings.clWebSettings.GetWebSetting("CashlinkRegistrar", xws.Owner)

		Dim oAPI As New clCashlinkRegistrar(DataBlock, oWebSetting)

		'get contract
		Dim oContract As New clContract(DataBlock, xws)

		'get csutomer
		Dim oCustomer = oContract.GetCustomer
		Dim enBitNo = clBankAccountUsage.enUsageTypeBitNo.enDepot
		' FirstOrDefault gives Nothing when the contract has no depot account, and
		' CreateEthereumWallet then throws.
		Dim oBa = oContract.GetBankAccountIdentifiers(enBitNo).FirstOrDefault

		'create customer
		oAPI.CreateCustomer(oCustomer.Identifier)
		oAPI.CreateEthereumWallet(oCustomer.Identifier, oBa)

		''create investment: has to be done manually @cashlink, as cashlinks no-code configuration
		''cannot be executed via API, documents have to be uploaded
		Dim strService = "Zeichnungsschein"
		' Takes the last file stored under that service name.
		Dim oFile = oContract.GetFiles(strService).LastOrDefault()
		oAPI.CreateInvestment(xws, oBa, oFile.Identifier)
	End Sub

	''' <summary>
	''' Returns the investor's remote id. It makes sure three remote objects exist in order: the
	''' investor, the identification document, and an identification that links the document to the
	''' investor. The document and identification steps run even when the investor already exists,
	''' so calling it again finishes a run that stopped partway.
	''' </summary>
	Public Function CreateCustomer(riCustomer As clRowIdentifier, Optional riLegitimation As clRowIdentifier = Nothing) As String
		If riCustomer Is Nothing Then Throw New MimevelException("customer empty")
		If riCustomer.TableID <> "10" Then Throw New MimevelException("Für die Tabelle " & riCustomer.TableID & " kann bei Cashlink kein Kunde erstellt werden.")
		Dim oCustomer As New clCustomer(DataBlock, riCustomer)

		' With no legitimation given, the customer's current identification is used; if there is
		' none, the null-conditional yields Nothing and the next line throws.
		If riLegitimation Is Nothing Then riLegitimation = oCustomer.GetCurrentIdentification?.Identifier
		If riLegitimation Is Nothing Then Throw New MimevelException("Legitmation does not exist")

		If riLegitimation.TableID <> "B3" Then Throw New MimevelException("Für die Tabelle " & riLegitimation.TableID & " kann bei Cashlink keine Identification erstellt werden.")

		'##### Is customer created?
		Dim oInvestor = clInterfaceRelation.GetRelation(DataBlock, riCustomer, moApiClient)

		Dim oIdent As New eAgentur.clIdentification(DataBlock, riLegitimation)
		If oIdent Is Nothing Then Throw New MimevelException("Legitmation does not exist")

		' The document is checked before any remote call, so a legitimation without a file aborts
		' before an investor is created.
		Dim oDoc = oIdent.GetFile
		If oDoc Is Nothing Then Throw New MimevelException("Legitmation has no document")

		If oInvestor Is Nothing Then
			'## NO => create
			Dim loRequest = BuildCreateInvestorRequest(oCustomer.Address)
			' Each create call sends a new GUID as its first argument, so repeats are avoided by
			' the relation lookup above, not by reusing this value.
			Dim response = moApiClient.CreateInvestor(Guid.NewGuid.ToString, loRequest)
			' SetRelation returns the link object; its ExtID holds the remote investor id used
			' below and returned at the end.
			oInvestor = clInterfaceRelation.SetRelation(DataBlock, riCustomer, moApiClient, CType(response, mimevel.apiclient.cashlink.registrar.models.Investor).id)
		Else
			mdTracer.TraceDebug("Investor already exists on Cashlink instance")
		End If

		'##### Is file created?
		Dim riFile = oDoc.Identifier

		Dim oFile = clInterfaceRelation.GetRelation(DataBlock, riFile, moApiClient)
		If oFile Is Nothing Then
			'## Create the document if it is not present
			Dim reponse = moApiClient.CreateDocument(Guid.NewGuid.ToString, oDoc.GetBytes, oDoc.Designation)
			oFile = clInterfaceRelation.SetRelation(DataBlock, riFile, moApiClient, CType(reponse, mimevel.apiclient.cashlink.registrar.models.Document).id)
		Else
			mdTracer.TraceDebug("File already exists on Cashlink instance")
		End If

		'##### Is identification created?
		Dim oIdentification = clInterfaceRelation.GetRelation(DataBlock, riLegitimation, moApiClient)
		If oIdentification Is Nothing Then
			Dim loRequester = New mimevel.apiclient.cashlink.registrar.investors.identifications.post.Request()
			' The identification refers to the uploaded document's remote id, so the document step
			' must come first.
			loRequester.legitimation_protocol_id = oFile.ExtID
			Dim response = moApiClient.CreateIdentification(Guid.NewGuid.ToString, oInvestor.ExtID, loRequester)
			clInterfaceRelation.SetRelation(DataBlock, riLegitimation, moApiClient, CType(response, mimevel.apiclient.cashlink.registrar.models.Identification).id)
		Else
			mdTracer.TraceDebug("Identification already exists on Cashlink instance")
		End If
		Return oInvestor.ExtID
	End Function

	''' <summary>
	''' Requires an existing investor link and returns the remote wallet id, creating the wallet
	''' only when the B2 row has no link yet.
	''' </summary>
	Public Function CreateEthereumWallet(riCustomer As clRowIdentifier, riWallet As clRowIdentifier) As String
		If riCustomer Is Nothing OrElse riCustomer.TableID <> "10" Then Throw New MimevelException("Für die Tabelle " & riCustomer?.TableID & " kann bei Cashlink kein Wallet erstellt werden.")
		If riWallet Is Nothing OrElse riWallet.TableID <> "B2" Then Throw New MimevelException("Für die Tabelle " & riWallet?.TableID & " kann bei Cashlink kein Wallet erstellt werden.")
		Dim oCustomer As New clCustomer(DataBlock, riCustomer)
		'##### Is customer created?
		Dim oInvestor = clInterfaceRelation.GetRelation(DataBlock, riCustomer, moApiClient)
		If oInvestor Is Nothing Then Throw New MimevelException("Customer does not have an investorID at cashlink.")
		Dim oBa = New clBankAccountLight(DataBlock, riWallet)
		'##### Is wallet created?
		Dim oWallet = clInterfaceRelation.GetRelation(DataBlock, riWallet, moApiClient)
		If oWallet Is Nothing Then
			Dim request As New mimevel.apiclient.cashlink.registrar.investors.wallets.post.Request()
			' The account number field of the B2 row is sent as the wallet address.
			request.address = oBa.KontoNr
			Dim response = moApiClient.CreateEthereumWallet(Guid.NewGuid.ToString, oInvestor.ExtID, request)
			oWallet = clInterfaceRelation.SetRelation(DataBlock, riWallet, moApiClient, CType(response, mimevel.apiclient.cashlink.registrar.models.Wallet).id)
		Else
			mdTracer.TraceDebug("Wallet already has an walletID at cashlink.")
		End If
		Return oWallet.ExtID
	End Function


	''' <summary>
	''' Returns the remote investment id. The contract's customer must already have an investor link
	''' and the wallet a wallet link. The file is uploaded when it has no link, even if the
	''' investment itself already exists.
	''' </summary>
	Public Function CreateInvestment(riContract As clRowIdentifier, riWallet As clRowIdentifier, riFile As clRowIdentifier) As String
		If riContract Is Nothing OrElse riContract.TableID <> "20" Then Throw New MimevelException("Für die Tabelle " & riContract?.TableID & " kann bei Cashlink kein Investment erstellt werden.")
		If riWallet Is Nothing OrElse riWallet.TableID <> "B2" Then Throw New MimevelException("Für die Tabelle " & riWallet?.TableID & " kann bei Cashlink keine Kontoverbindung erstellt werden.")
		If riFile Is Nothing OrElse riFile.TableID <> "7Q" Then Throw New MimevelException("Für die Tabelle " & riFile?.TableID & " kann bei Cashlink kein Dokument erstellt werden.")
		Dim oContract As New clContract(DataBlock, riContract)

		'##### get investment
		Dim oInvestment = clInterfaceRelation.GetRelation(DataBlock, riContract, moApiClient)

		'##### get investor
		Dim oInvestor = clInterfaceRelation.GetRelation(DataBlock, oContract.GetCustomer().Identifier, moApiClient)
		If oInvestor Is Nothing Then Throw New MimevelException("Customer does not have an investorID at cashlink.")

		'##### get wallet
		Dim oWallet = clInterfaceRelation.GetRelation(DataBlock, riWallet, moApiClient)
		If oWallet Is Nothing Then Throw New MimevelException("Wallet does not have an walletID at cashlink.")

		'##### Is file created?
		'##### Is file created?
		Dim oFile = clInterfaceRelation.GetRelation(DataBlock, riFile, moApiClient)
		If oFile Is Nothing Then
			'## NO => create
			Dim oDoc As New eAgentur.clFile(DataBlock, riFile)
			Dim reponse = moApiClient.CreateDocument(Guid.NewGuid.ToString, oDoc.GetBytes, oDoc.Designation)
			oFile = clInterfaceRelation.SetRelation(DataBlock, riFile, moApiClient, CType(reponse, mimevel.apiclient.cashlink.registrar.models.Document).id)
		Else
			mdTracer.TraceDebug("File already exists on Cashlink instance")
		End If

		'##### Is investment created?
		If oInvestment Is Nothing Then
			'## NO => create
			Dim request = New mimevel.apiclient.cashlink.registrar.investments.post.Request()
			request.investor_id = oInvestor.ExtID
			request.wallet = oWallet.ExtID
			' Units are the contract's shares in balance mode enAlle, with Date.MinValue for both
			' dates, converted to an integer.
			request.units = mdTypes.MakeInt(oContract.GetShares(Nothing, Date.MinValue, Date.MinValue, clContract.enBalanceModus.enAlle))
			request.signed_at = mdTypes.MakedateNullable(oContract.DateSigned, Nothing)
			request.accepted_at = mdTypes.MakedateNullable(oContract.DateAccepted, Nothing)
			' The self-disclosure time reuses the signing date.
			request.self_disclosure_submitted_at = mdTypes.MakedateNullable(oContract.DateSigned, Nothing)
			request.signed_documents = New List(Of mimevel.apiclient.cashlink.registrar.models.SignedDocument)()
			' Exactly one signed document is attached, with category and subject set to
			' "unspecified".
			request.signed_documents.Add(New mimevel.apiclient.cashlink.registrar.models.SignedDocument() With {.document_id = oFile.ExtID, .category = "unspecified", .subject = "unspecified"})
			Dim response = moApiClient.CreateInvestment(Guid.NewGuid.ToString, request)
			oInvestment = clInterfaceRelation.SetRelation(DataBlock, riContract, moApiClient, CType(response, mimevel.apiclient.cashlink.registrar.models.Investment).id)

		Else
			mdTracer.TraceDebug("Contract already has an investmentID at cashlink.")
		End If

		Return oInvestment.ExtID
	End Function

	''' <summary>
	''' Needs an investment link created by CreateInvestment, otherwise it throws; returns the id
	''' from the API response.
	''' </summary>
	Public Function StartCreditInvestment(riContract As clRowIdentifier) As String
		If riContract.TableID <> "20" Then Throw New MimevelException("Für die Tabelle " & riContract.TableID & " kann bei Cashlink kein Investment erstellt werden.")
		Dim oContract As New clContract(DataBlock, riContract)
		Dim oInvestment = clInterfaceRelation.GetRelation(DataBlock, riContract, moApiClient)

		If oInvestment Is Nothing Then
			Throw New MimevelException("Contract does not have an investmentID at cashlink.")
		Else
			Return moApiClient.StartCreditInvestment(oInvestment.ExtID).id
		End If
	End Function


	''' <summary>
	''' Builds a natural-person investor from the address, with is_beneficiary fixed to True and
	''' pep_status to False.
	''' </summary>
	Private Function BuildCreateInvestorRequest(oAddress As clAddress) As mimevel.apiclient.cashlink.registrar.investors.post.Request
		Dim oRequest = New mimevel.apiclient.cashlink.registrar.investors.post.Request()

		oRequest.is_beneficiary = True
		oRequest.pep_status = False

		oRequest.natural_person = New mimevel.apiclient.cashlink.registrar.models.NaturalPerson()
		oRequest.natural_person.birth_date = oAddress.GebDat
		oRequest.natural_person.birth_place = oAddress.GebOrt
		oRequest.natural_person.citizenship = ToThreeDigitCountry(oAddress.Staat)
		oRequest.natural_person.city = oAddress.Wohnort
		oRequest.natural_person.country = ToThreeDigitCountry(oAddress.Land)
		oRequest.natural_person.forename = oAddress.Vorname
		oRequest.natural_person.surname = oAddress.Nachname
		oRequest.natural_person.street = oAddress.Strasse
		oRequest.natural_person.zip = oAddress.PLZ
		' Salutation ignores case: "Herr" gives MR, "FRAU" gives MS, and anything else, including
		' empty, falls through to D.
		If oAddress.Anrede.EqualsCI("herr") Then oRequest.natural_person.salutation = "MR"
		If oAddress.Anrede.EqualsCI("frau") Then oRequest.natural_person.salutation = "MS"
		If String.IsNullOrEmpty(oRequest.natural_person.salutation) Then oRequest.natural_person.salutation = "D"

		Return oRequest
	End Function

	''' <summary>
	''' Only the exact value "DE" is mapped (to "DEU"); any other value, including "de", throws, so
	''' investor creation fails for a non-German citizenship or country.
	''' </summary>
	Private Function ToThreeDigitCountry(strCountry As String) As String
		Select Case strCountry
			Case "DE"
				Return "DEU"
			Case Else
				Throw New MimevelException(_T($"unknown country {strCountry}", Nothing))
		End Select
	End Function

End Class
