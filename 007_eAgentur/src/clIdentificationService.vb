' Runs person identification against one of three external providers, PostIdent, IDnow or a Spider
' customer client, chosen when an instance is built from a web setting's category. Creating an
' identification turns the linked address row into a provider-specific request, records the
' submission on an interface relation and stores the returned case id, case URL and status on the
' identification. Retrieving a result fetches the case, maps the provider status onto local case
' statuses and Verified bits, archives the returned PDF as a DMS event, and can write corrected
' person and document data back while recording an old/new XML diff. Shared entry points pick the
' provider from Verified bits or stored settings, and static maps translate document types between
' local two-letter keys and provider codes.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports eAgentur.ExtensionMethods
Imports ICSharpCode.SharpZipLib.Zip
Imports mimevel.apiclient.ident.idnow
Imports mimevel.apiclient.ident.postident
Imports mimevel.apiclient.ident.postident.identcase
Imports mimevel.apiclient.ident.postident.models
Imports customers = mimevel.apiclient.spider.v3.customers

''' <summary>
''' An instance wraps the one client picked by the constructor; the other two client fields stay
''' Nothing, and every operation branches on which field is set, checking PostIdent first, then
''' IDnow, then Spider.
''' </summary>
Public Class clIdentificationService
    Inherits mimevel.apiclient.APIClientSpooler
    ''' <summary>
    ''' Data block handed to every row load and every Save in the class, so all reads and writes of
    ''' identifications, addresses, relations and events go through it.
    ''' </summary>
    Private mDataBlock As clDataBlock
    ''' <summary>
    ''' Shared list behind PossibleProviders; it holds the two provider names offered to callers.
    ''' </summary>
    Private Shared mPossibleProviders As New List(Of String) From {"PostIdent", "IDnow"}

#Region "Person Identification"
    ''' <summary>
    ''' The setting's Category alone decides which client is created. Any other category leaves all
    ''' three clients Nothing; IdentClient then returns Nothing, and methods that read
    ''' IdentClient.InterfaceName, such as CreateIdent_int, throw a NullReferenceException.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oSetting As clSettings.clWebSetting)
        mDataBlock = oDataBlock
        If oSetting.Category = "PostIdent" Then
            oPostIdentClient = mdRestClients.GetRestClient(Of PostIdentClient)(oSetting)
        ElseIf oSetting.Category = "IDnow" Then
            oIDnowClient = mdRestClients.GetRestClient(Of IDnowClient)(oSetting)
        ElseIf oSetting.Category = "Spider" Then
            oSpiderClient = mdRestClients.GetRestClient(Of mimevel.apiclient.spider.SpiderClient)(oSetting)
        End If

    End Sub

    ''' <summary>
    ''' Callers get a fresh array from ToArray, so changing the returned array does not touch the
    ''' shared list.
    ''' </summary>
    Public Shared ReadOnly Property PossibleProviders As String()
        Get
            Return mPossibleProviders.ToArray()
        End Get
    End Property
    ''' <summary>
    ''' The row-data overloads wrap the row in a clIdentification bound to this instance's data
    ''' block. Without process information, CreateIdent_int takes the PostIdent webhook from the
    ''' configured callback setting instead.
    ''' </summary>
    Public Sub CreateIdent(rdIdentification As clRowData)
        CreateIdent_int(New clIdentification(mDataBlock, rdIdentification), Nothing)
    End Sub
    Public Sub CreateIdent(rdIdentification As clRowData, oProcessInformation As clIdentificationProcessInformation)
        CreateIdent_int(New clIdentification(mDataBlock, rdIdentification), oProcessInformation)
    End Sub
    Public Sub CreateIdent(oIdentification As clIdentification)
        CreateIdent_int(oIdentification, Nothing)
    End Sub
    Public Sub CreateIdent(oIdentification As clIdentification, oProcessInformation As clIdentificationProcessInformation)
        CreateIdent_int(oIdentification, oProcessInformation)
    End Sub

    ''' <summary>
    ''' The progress callback is optional; when it is missing, ProcessIdent_int creates one and
    ''' shows it as a dialog unless the program runs console-only.
    ''' </summary>
    Public Sub RetrieveIdentResult(rdIdentification As clRowData, Optional oProgress As clProgressCallback = Nothing)
        RetrieveIdentResult(New clIdentification(mDataBlock, rdIdentification), oProgress)
    End Sub
    Public Sub RetrieveIdentResult(oIdentification As clIdentification, Optional oProgress As clProgressCallback = Nothing)
        ProcessIdent_int(oIdentification, oProgress)
    End Sub
    ''' <summary>
    ''' Returns the provider's case data as indented JSON, or an empty string when the instance
    ''' holds the Spider client.
    ''' </summary>
    Public Function GetRawIdentResult(oIdentification As clIdentification) As String
        Return GetRawIdentResult_Int(oIdentification)
    End Function

    ''' <summary>
    ''' Forwards unchanged to GetRawIdentResult; the Obsolete message points callers to that
    ''' correctly spelled name.
    ''' </summary>
    <Obsolete("Bitte GetRawIdentResult benutzen")>
    Public Function GetRawIdenResult(oIdentification As clIdentification) As String
        Return GetRawIdentResult(oIdentification)
    End Function
    ''' <summary>
    ''' Returns a zip archive of the identification's documents, or Nothing for the Spider client.
    ''' </summary>
    Public Function GetIdentDocuments(oIdentification As clIdentification) As Byte()
        Return GetIdentDocuments_Int(oIdentification)
    End Function

    ''' <summary>
    ''' Yields whichever client the constructor set. Its InterfaceName and PartnerName key the
    ''' interface relations and fill the progress texts, so every path that uses it needs a
    ''' recognised setting category.
    ''' </summary>
    Private ReadOnly Property IdentClient As mimevel.interfaces.IAPIClient
        Get
            If oPostIdentClient IsNot Nothing Then Return oPostIdentClient
            If oIDnowClient IsNot Nothing Then Return oIDnowClient
            If oSpiderClient IsNot Nothing Then Return oSpiderClient
            Return Nothing
        End Get
    End Property

#End Region
#Region "PostIdent "
    ''' <summary>
    ''' Exactly one of these three fields is non-Nothing after construction with a recognised
    ''' category; the checks throughout the class rely on this to pick the provider.
    ''' </summary>
    Private oPostIdentClient As PostIdentClient
    Private oIDnowClient As IDnowClient
    Private oSpiderClient As mimevel.apiclient.spider.SpiderClient

    ''' <summary>
    ''' Loads the linked address when AddressID is set, obtains the identification's interface
    ''' relation, builds and sends the provider request, then copies case id, URL and status into
    ''' the identification and saves it. The relation is stamped and saved at the very end, after
    ''' whichever branch ran, including when no branch sent anything.
    ''' </summary>
    Private Sub CreateIdent_int(oIdentification As clIdentification, oProcessInformation As clIdentificationProcessInformation)
        Dim oAddress As clAddress = Nothing
        If mdTools.IsNotEmpty(oIdentification.AddressID) Then
            oAddress = New clAddress(mDataBlock, oIdentification.AddressID)
        End If

        ' SetRelation keys the relation on the identification row and the current client's
        ' interface and partner names; the fifth argument is passed as Nothing.
        Dim oInterfaceRelation As clInterfaceRelation = clInterfaceRelation.SetRelation(mDataBlock, oIdentification.Identifier, IdentClient.InterfaceName, IdentClient.PartnerName, Nothing)
        ' The submit id is "B3" followed by the identification key, so key "4711" gives "B34711".
        ' It is sent as PostIdent custom1 and as the IDnow tracking id and create key, and stored
        ' as the relation's SubmittedId.
        Dim strSubmitID As String = "B3" & oIdentification.Key
        oInterfaceRelation.SubmittedId = strSubmitID

        ' PostIdent branch: contact and document data come from the address; validity, issuer and
        ' process data come from the identification itself.
        If oPostIdentClient IsNot Nothing Then
            Dim oRequest As New identcase.create.Request()
            oRequest.customData.custom1 = strSubmitID
            If oAddress IsNot Nothing Then
                oRequest.contactDataProvided.title = oAddress.Titel
                oRequest.contactDataProvided.firstName = oAddress.Vorname
                oRequest.contactDataProvided.lastName = oAddress.Nachname

                ' The contact source depends on the link: customer-linked identifications use
                ' fields B0821 and B0823, carer-linked ones use B0822 and B0824, and a set
                ' CustomerID wins over CarerID. With neither set, email and mobile phone stay
                ' unset.
                If mdTools.IsNotEmpty(oIdentification.CustomerID) Then
                    oRequest.contactDataProvided.email = oAddress.GetFieldData("B0821", Nothing).ValueStringNullable
                    oRequest.contactDataProvided.mobilePhone = oAddress.GetFieldData("B0823", Nothing).ValueStringNullable
                ElseIf mdTools.IsNotEmpty(oIdentification.CarerID) Then
                    oRequest.contactDataProvided.email = oAddress.GetFieldData("B0822", Nothing).ValueStringNullable
                    oRequest.contactDataProvided.mobilePhone = oAddress.GetFieldData("B0824", Nothing).ValueStringNullable
                End If

                oRequest.contactDataProvided.address.streetAddress = oAddress.Strasse
                oRequest.contactDataProvided.address.appendix = oAddress.GetFieldData("B0806", Nothing).ValueStringNullable
                oRequest.contactDataProvided.address.postalCode = oAddress.PLZ
                oRequest.contactDataProvided.address.city = oAddress.Wohnort
                oRequest.contactDataProvided.address.country = oAddress.Land
                ' The document's address is assigned from the contact address just filled, so both
                ' sections of the request describe the same postal address.
                oRequest.identificationDocumentProvided.address = oRequest.contactDataProvided.address
                If mdTools.IsNotEmpty(oIdentification.DocumentType) Then
                    ' The local key is turned into the PostIdent numeric type, e.g. "RP" maps to
                    ' enPassport, giving "2" and then the integer 2. Keys without a PostIdent code
                    ' map to Nothing before MakeInt.
                    oRequest.identificationDocumentProvided.type = mdTypes.MakeInt(MapLegitimationKeyToPostIdentDocType(oIdentification.DocumentType))
                End If
                oRequest.identificationDocumentProvided.firstName = oAddress.Vorname
                oRequest.identificationDocumentProvided.lastName = oAddress.Nachname
                oRequest.identificationDocumentProvided.birthName = oAddress.GetFieldData("B0836", Nothing).ValueStringNullable
                oRequest.identificationDocumentProvided.birthPlace = oAddress.GetFieldData("B0834", Nothing).ValueStringNullable
                ' The birth date goes through MakedateNullable, so an address without GebDat
                ' passes an empty date to setBirthDate.
                oRequest.identificationDocumentProvided.setBirthDate(mdTypes.MakedateNullable(oAddress.GebDat, Nothing))
                oRequest.identificationDocumentProvided.nationality = oAddress.GetFieldData("B0608", Nothing).ValueStringNullable
            End If

            ' These four values are set even when no address exists, because they live on the
            ' identification rather than on the address.
            oRequest.identificationDocumentProvided.setDateIussed(oIdentification.ValidFrom)
            oRequest.identificationDocumentProvided.setDateOfExpiry(oIdentification.ValidUntil)
            oRequest.identificationDocumentProvided.authority = oIdentification.Issuer
            oRequest.identificationDocumentProvided.countryOfDocument = oIdentification.IssuerCountry

            ' targetCountry, preferredLanguage, webHookUrl and referenceId are written through the
            ' base models.ProcessData type via DirectCast, while the callback URLs are set on the
            ' derived instance directly.
            Dim oProcessData As New identcase.create.ProcessData

            ' Target country and preferred language are fixed values, not taken from the address.
            DirectCast(oProcessData, models.ProcessData).targetCountry = "DEU"
            DirectCast(oProcessData, models.ProcessData).preferredLanguage = "DE_DE"
            ' Explicit process information takes precedence over the configured callback. The
            ' success URL fills the success, review-pending and coupon-requested callbacks; the
            ' error URL fills the declined, incomplete and cancelled-and-closed callbacks; empty
            ' values leave their callbacks unset.
            If oProcessInformation IsNot Nothing Then
                If mdTools.IsNotEmpty(oProcessInformation.WebHookUrl) Then
                    DirectCast(oProcessData, models.ProcessData).webHookUrl = oProcessInformation.WebHookUrl
                End If
                If mdTools.IsNotEmpty(oProcessInformation.SuccessUrl) Then
                    oProcessData.callbackUrlSuccess = New MultiPlatformUrl() With {.webUrl = oProcessInformation.SuccessUrl}
                    oProcessData.callbackUrlReviewPending = New MultiPlatformUrl() With {.webUrl = oProcessInformation.SuccessUrl}
                    oProcessData.callbckUrlCouponRequested = New MultiPlatformUrl() With {.webUrl = oProcessInformation.SuccessUrl}
                End If
                If mdTools.IsNotEmpty(oProcessInformation.ErrorUrl) Then
                    oProcessData.callbackUrlDeclined = New MultiPlatformUrl() With {.webUrl = oProcessInformation.ErrorUrl}
                    oProcessData.callbackUrlIncomplete = New MultiPlatformUrl() With {.webUrl = oProcessInformation.ErrorUrl}
                    oProcessData.callBackURLCancelledAndClosed = New MultiPlatformUrl() With {.webUrl = oProcessInformation.ErrorUrl}
                End If

            Else

                ' Without process information, the webhook comes from the PostIdent web setting's
                ' "CallBackUrl_for_ixbeRenIdent" value. Trailing slashes are trimmed before the
                ' key is appended, so both "base/" and "base" with key "4711" give "base/4711"; an
                ' empty setting leaves the webhook unset.
                Dim oSetting As clSettings.clWebSetting = clSettings.clWebSettings.GetWebSetting(oPostIdentClient.InterfaceName, DirectCast(oPostIdentClient, mimevel.apiclient.APIClient).PartnerName)
                If mdTools.IsNotEmpty(oSetting.GetSetting("CallBackUrl_for_ixbeRenIdent")) Then
                    DirectCast(oProcessData, models.ProcessData).webHookUrl = oSetting.GetSetting("CallBackUrl_for_ixbeRenIdent").TrimEnd("/"c) & "/" & oIdentification.Key
                End If

            End If

            ' referenceId is always the identification key, whichever way the callbacks were
            ' filled.
            DirectCast(oProcessData, models.ProcessData).referenceId = oIdentification.Key

            oRequest.processData = oProcessData


            ' The relation is passed along with the request. The returned caseId becomes both the
            ' relation's ExtID and the identification's CaseID, and validUntil is kept as
            ' CaseExpiration. The identification is saved here; the relation is saved after the
            ' provider branches.
            Dim oResponse = oPostIdentClient.CreateIdentCase(oRequest, oInterfaceRelation)
            oInterfaceRelation.ExtID = oResponse.caseId
            oIdentification.CaseID = oResponse.caseId
            oIdentification.CaseUrl = oResponse.webStart.caseURL
            oIdentification.CaseStatus = "initialisiert"
            oIdentification.CaseExpiration = oResponse.validUntil
            oIdentification.Save(mDataBlock)
        ElseIf oIDnowClient IsNot Nothing Then
            ' IDnow branch: all person data comes from the address; only the tracking id is set
            ' when no address exists.
            Dim oIdentRequest As New ident.create.Request
            If oAddress IsNot Nothing Then
                ' The birthday is set only when GebDat has a value, because MakeDate needs an
                ' actual date.
                If oAddress.GebDat.HasValue Then
                    oIdentRequest.setBirthDay(mdTypes.MakeDate(oAddress.GebDat, Nothing))
                End If
                oIdentRequest.birthname = oAddress.GetFieldData("B0836", Nothing).ValueStringNullable
                oIdentRequest.birthplace = oAddress.GetFieldData("B0834", Nothing).ValueStringNullable
                oIdentRequest.city = oAddress.Wohnort
                ' The country code is upper-cased before sending, so "de" is sent as "DE".
                oIdentRequest.country = mdTypes.MakeText(oAddress.Land).ToUpper()

                ' Same contact-field choice as the PostIdent branch: customer fields first, carer
                ' fields second, nothing when neither link is set.
                If mdTools.IsNotEmpty(oIdentification.CustomerID) Then
                    oIdentRequest.email = oAddress.GetFieldData("B0821", Nothing).ValueStringNullable
                    oIdentRequest.mobilephone = oAddress.GetFieldData("B0823", Nothing).ValueStringNullable
                ElseIf mdTools.IsNotEmpty(oIdentification.CarerID) Then
                    oIdentRequest.email = oAddress.GetFieldData("B0822", Nothing).ValueStringNullable
                    oIdentRequest.mobilephone = oAddress.GetFieldData("B0824", Nothing).ValueStringNullable
                End If

                oIdentRequest.firstname = oAddress.Vorname
                oIdentRequest.gender = oAddress.Anrede
                oIdentRequest.lastname = oAddress.Nachname
                oIdentRequest.nationality = oAddress.GetFieldData("B0608", Nothing).ValueStringNullable
                ' Only the first two characters of the locale are used, lower-cased, so "DE_de"
                ' becomes "de". Locales of one character or empty ones leave preferredLang unset.
                If mdTools.IsNotEmpty(oAddress.Locale) AndAlso oAddress.Locale.Length > 1 Then
                    oIdentRequest.preferredLang = oAddress.Locale.Left(2).ToLower()
                End If
                oIdentRequest.street = oAddress.Strasse
                oIdentRequest.title = oAddress.Titel
                oIdentRequest.zipcode = oAddress.PLZ
            End If

            oIdentRequest.trackingid = strSubmitID
            ' The submit id is both the create key and the tracking id. The case URL is built by
            ' the client from the returned id rather than taken from the response, and no
            ' expiration is stored for this provider.
            Dim oResponse As ident.create.Response = oIDnowClient.CreateIdent(strSubmitID, oIdentRequest, oInterfaceRelation)
            oInterfaceRelation.ExtID = oResponse.id
            oIdentification.CaseID = oResponse.id
            oIdentification.CaseUrl = oIDnowClient.GetRedirectURL(oResponse.id)
            oIdentification.CaseStatus = "initialisiert"
            oIdentification.Save(mDataBlock)
        ElseIf oSpiderClient IsNot Nothing Then
            If oAddress IsNot Nothing Then

                ' The request type depends on the address type: persons get a Person with birth
                ' date, names, citizenships and gender; every other type becomes an Organisation
                ' named after Firma.
                Dim oRequest As customers.post.Request
                If oAddress.Typ = clAddress.enAddressType.enPerson Then
                    Dim oPerson As New customers.post.Person
                    DirectCast(oPerson, customers.post.Request).type = "PERSON"
                    ' The birth date is split into separate year, month and day parts before being
                    ' added to datesOfBirth.
                    If oAddress.GebDat.HasValue Then
                        Dim oDate As New customers.post.Date
                        oDate.year = oAddress.GebDat.Value.Year
                        oDate.month = oAddress.GebDat.Value.Month
                        oDate.day = oAddress.GebDat.Value.Day
                        oPerson.datesOfBirth.Add(oDate)
                    End If

                    oPerson.names.Add(New customers.post.Name With {.firstName = oAddress.Vorname, .lastName = oAddress.Nachname})
                    If mdTools.IsNotEmpty(oAddress.Staat) Then
                        ' Staat holds a comma-separated list, so "DE,AT" adds two citizenships.
                        ' Empty pieces are dropped, but spaces are kept, so "DE, AT" yields "DE"
                        ' and " AT".
                        For Each strCountry In oAddress.Staat.Split(",", StringSplitOptions.RemoveEmptyEntries)
                            oPerson.citizenships.Add(strCountry)
                        Next
                    End If

                    ' Only "Herr" and "Frau" map to a definite gender; any other salutation,
                    ' including an empty one, becomes "UNKNOWN". The salutation itself is also
                    ' copied into the title when it is not empty.
                    Select Case oAddress.Anrede
                        Case "Herr"
                            DirectCast(oPerson, customers.post.Request).gender = "MALE"
                        Case "Frau"
                            DirectCast(oPerson, customers.post.Request).gender = "FEMALE"
                        Case Else
                            DirectCast(oPerson, customers.post.Request).gender = "UNKNOWN"
                    End Select

                    If mdTools.IsNotEmpty(oAddress.Anrede) Then
                        DirectCast(oPerson, customers.post.Request).title = oAddress.Anrede
                    End If

                    oRequest = oPerson
                Else

                    Dim oOrganisation As New customers.post.Organisation
                    DirectCast(oOrganisation, customers.post.Request).type = "ORGANISATION"
                    oOrganisation.names.Add(oAddress.Firma)

                    oRequest = oOrganisation
                End If

                ' The address's WebFullID is the customer reference; the same value becomes the
                ' address relation's SubmittedId and the reference used to start the video
                ' identification below.
                oRequest.reference = oAddress.Identifier.WebFullID
                If mdTools.IsNotEmpty(oAddress.Land) Then
                    oRequest.countriesOfResidence.Add(oAddress.Land)
                End If
                ' EMail1 and field B0821 are both added when present, with no duplicate check, so
                ' an identical value appears twice.
                If mdTools.IsNotEmpty(oAddress.EMail1) Then
                    oRequest.emails.Add(oAddress.EMail1)
                End If
                If Not oAddress.GetFieldData("B0821", Nothing).Empty Then
                    oRequest.emails.Add(oAddress.GetFieldData("B0821", Nothing).ValueString)
                End If
                ' Each phone number has its spaces stripped and leading plus signs trimmed, so
                ' "+49 170 123" becomes "49170123". Numbers are added in the order MobilTel1,
                ' B0823, Tel1, B0815, B0816.
                If mdTools.IsNotEmpty(oAddress.MobilTel1) Then
                    oRequest.telephones.Add(clStrUtil.StripSpaces(oAddress.MobilTel1).TrimStart("+"c))
                End If
                If Not oAddress.GetFieldData("B0823", Nothing).Empty Then
                    oRequest.telephones.Add(clStrUtil.StripSpaces(oAddress.GetFieldData("B0823", Nothing).ValueString).TrimStart("+"c))
                End If
                If mdTools.IsNotEmpty(oAddress.Tel1) Then
                    oRequest.telephones.Add(clStrUtil.StripSpaces(oAddress.Tel1).TrimStart("+"c))
                End If

                If Not oAddress.GetFieldData("B0815", Nothing).Empty Then
                    oRequest.telephones.Add(clStrUtil.StripSpaces(oAddress.GetFieldData("B0815", Nothing).ValueString).TrimStart("+"c))
                End If
                If Not oAddress.GetFieldData("B0816", Nothing).Empty Then
                    oRequest.telephones.Add(clStrUtil.StripSpaces(oAddress.GetFieldData("B0816", Nothing).ValueString).TrimStart("+"c))
                End If

                ' Same two-letter lower-cased locale rule as the IDnow branch.
                If mdTools.IsNotEmpty(oAddress.Locale) AndAlso oAddress.Locale.Length > 1 Then
                    oRequest.preferredLanguage = oAddress.Locale.Left(2).ToLower()
                End If

                ' A single structured address of type "BASIC" is sent, filled from street, field
                ' B0806, postal code, city and country.
                Dim oStructuredAddress As New customers.post.StructuredAddress
                oRequest.structuredAddresses.Add(oStructuredAddress)
                oStructuredAddress.street = oAddress.Strasse
                oStructuredAddress.type = "BASIC"

                oStructuredAddress.addition = oAddress.GetFieldData("B0806", Nothing).ValueStringNullable
                oStructuredAddress.zipCode = oAddress.PLZ
                oStructuredAddress.city = oAddress.Wohnort
                oStructuredAddress.countryCode = oAddress.Land

                ' The customer record has its own relation keyed on the address row, separate from
                ' the identification's relation. It is reused when it exists, created otherwise,
                ' and saved with time and reference once the customer has been sent.
                Dim oInterfaceRelationAdress As clInterfaceRelation = clInterfaceRelation.GetRelation(mDataBlock, oAddress.Identifier, oSpiderClient)
                If oInterfaceRelationAdress Is Nothing Then
                    oInterfaceRelationAdress = clInterfaceRelation.SetRelation(mDataBlock, oAddress.Identifier, oSpiderClient, Nothing)
                End If
                oSpiderClient.Customers(oRequest, oInterfaceRelationAdress)
                oInterfaceRelationAdress.Submitted = DateTime.Now
                oInterfaceRelationAdress.SubmittedId = oAddress.Identifier.WebFullID
                oInterfaceRelationAdress.Save(mDataBlock)


                ' The identification is started for the customer reference just sent. Invitation
                ' sending is turned off; the returned session URL is kept as the case URL instead.
                Dim oParam As New customers.ident.post.Request
                oParam.references.Add(oRequest.reference)

                oParam.sendInvitation = False

                ' Only the first entry of the response is read. FAILED and REFERENCE_NOT_FOUND
                ' mark the request as invalid, INITIATED marks it as initialised, and any other
                ' state leaves CaseStatus unchanged.
                Dim oIdentResponse As customers.ident.post.Response = oSpiderClient.StartCustomersIdentVideo(oParam, oInterfaceRelation)
                oInterfaceRelation.ExtID = oIdentResponse(0).reference
                oIdentification.CaseID = oIdentResponse(0).reference
                oIdentification.CaseUrl = oIdentResponse(0).sessionUrl
                If oIdentResponse(0).state.IsAnyOf("FAILED", "REFERENCE_NOT_FOUND") Then
                    oIdentification.CaseStatus = "ungueltigeAnfrage"
                ElseIf oIdentResponse(0).state = "INITIATED" Then
                    oIdentification.CaseStatus = "initialisiert"
                End If
                oIdentification.Save(mDataBlock)
            End If
        End If
        ' Runs after every branch, so the relation always gets a submission time and is saved,
        ' even when nothing was sent.
        oInterfaceRelation.Submitted = DateTime.Now
        oInterfaceRelation.Save(mDataBlock)
    End Sub

    ''' <summary>
    ''' Ensures a progress callback, fetches the case from the current provider, hands it to the
    ''' matching result processor, then stamps the relation's import time. The relation comes from
    ''' GetIdentifiactionRelation; when none exists, setting Imported throws after the result has
    ''' already been saved.
    ''' </summary>
    Private Sub ProcessIdent_int(oIdentification As clIdentification, Optional oProgress As clProgressCallback = Nothing)
        If oProgress Is Nothing Then
            ' A default callback allows six steps, and its dialog is shown only when the program
            ' is not console-only.
            oProgress = New clProgressCallback(6)
            If Not mdGlobals.ConsoleOnly Then
                oProgress.ShowDialog(Nothing)
            End If
        End If
        ' Makes room for six more steps. For example, with Progress 0 and ProgressMax 6, 0 − 6 =
        ' −6 is below 6, so ProgressMax grows to 12.
        If oProgress.ProgressMax < 6 OrElse oProgress.Progress - oProgress.ProgressMax < 6 Then
            oProgress.ProgressMax += 6
        End If
        Dim oIDR As clInterfaceRelation = GetIdentifiactionRelation(oIdentification)

        If oProgress IsNot Nothing Then
            oProgress.Increment(1, mdGlobals._TF("Rufe {0} Identifikationsdaten ab", IdentClient.InterfaceName))
        End If

        If oPostIdentClient IsNot Nothing Then
            ' The case is fetched without a relation, using the same two flags as
            ' GetIdentDocuments, which reads the result records from the response.
            Dim oResponse As identcase.get.Response = oPostIdentClient.GetIdentCase(oIdentification.CaseID, Nothing, True, True)
            ProcessPostIdentResult(oIdentification, oResponse, oProgress)
        ElseIf oIDnowClient IsNot Nothing Then
            Dim oResponse = oIDnowClient.GetIdent(oIdentification.CaseID, oIDR)
            ProcessIdnowIdent(oIdentification, oResponse, oProgress)
        End If

        oIDR.Imported = Now()
        oIDR.Save()
    End Sub

    ''' <summary>
    ''' Maps a PostIdent case onto the identification. Statuses that are not yet final return early
    ''' without saving, expired cases become "abgelaufen", and success or decline set Verified bits
    ''' and status. On success the data is mapped back and every result PDF is archived. The
    ''' identification and address are saved at the end.
    ''' </summary>
    Private Sub ProcessPostIdentResult(oIdentification As clIdentification, oIdent As identcase.get.Response, Optional oProgress As clProgressCallback = Nothing)
        Dim oAddress As clAddress = Nothing
        If mdTools.IsNotEmpty(oIdentification.AddressID) Then
            oAddress = New clAddress(mDataBlock, oIdentification.AddressID)
        End If

        ' Status "new" returns before anything is saved. Only the two listed statuses are
        ' evaluated; any other status skips straight to saving the identification unchanged.
        Select Case oIdent.caseStatus.status
            Case "new"
                Return
            Case "in progres", "closed"
                ' A case counts as expired when it has no primary identification or its validUntil
                ' lies in the past; either way the status becomes "abgelaufen".
                If oIdent.primaryIdent Is Nothing OrElse (oIdent.caseStatus.validUntil.HasValue AndAlso oIdent.caseStatus.validUntil < DateTime.Now()) Then
                    If oProgress IsNot Nothing Then
                        oProgress.Increment(4, mdGlobals._T("Ident ist abgelaufen", Nothing))
                    End If
                    oIdentification.CaseStatus = "abgelaufen"
                Else
                    ' The provider's identification time is copied into Submitted first, but
                    ' success and decline overwrite it with the current time. The early returns
                    ' below leave this change unsaved.
                    If oIdent.primaryIdent.identificationStatus.identificationTime.HasValue Then
                        oIdentification.Submitted = oIdent.primaryIdent.identificationStatus.identificationTime.Value
                    End If
                    Select Case oIdent.primaryIdent.identificationStatus.status
                        ' "started" and "incomplete" return without saving, so the identification
                        ' stays as it was in the database.
                        Case "started"
                            Return
                        Case "coupon requested", "review pending"
                            If oProgress IsNot Nothing Then
                                oProgress.Increment(4, mdGlobals._T("Ident vorläufig bestätigt", Nothing))
                            End If
                            oIdentification.CaseStatus = "vorlaeufig"
                        Case "incomplete"
                            Return
                        ' Success sets Verified bit 2, and also bit 5 when the method is "video".
                        ' The status becomes "bestaetigt" and Submitted becomes the current time.
                        Case "success" : ' JA
                            oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 2)
                            If oIdent.primaryIdent.identificationMethod = "video" Then
                                oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 5)
                            End If
                            If oProgress IsNot Nothing Then
                                oProgress.Increment(1, mdGlobals._T("Ident bestätigt", Nothing))
                            End If

                            oIdentification.Submitted = DateTime.Now
                            oIdentification.CaseStatus = "bestaetigt"

                            If oAddress IsNot Nothing Then
                                ' The client's two apply flags decide whether mapped person and
                                ' document values are written into the rows. The returned XML is
                                ' stored as ChangedData either way, and stays Nothing when nothing
                                ' differed.
                                oIdentification.ChangedData = MapDataPostIdent(oIdent, oIdentification, oAddress, oPostIdentClient.IsApplayResultDataPerson(), oPostIdentClient.IsApplyResultDataIdentification())
                            End If

                            For Each oRecord In oIdent.primaryIdent.records
                                ' Only records of type "result" with MIME type "application/pdf"
                                ' are archived, and the loop does not stop after the first. Once
                                ' the first record has stored its event reference, later matching
                                ' records open and update that same event.
                                If oRecord IsNot Nothing AndAlso "result".Equals(oRecord.type) AndAlso "application/pdf".Equals(oRecord.mimeType) Then
                                    If oProgress IsNot Nothing Then
                                        oProgress.Increment(1, mdGlobals._T("Erstelle Identifikationsereignis", Nothing))
                                    End If

                                    Dim oEvent As clArchiveManager = Nothing
                                    ' Choosing the event: with central events, an existing
                                    ' EventReference reopens the event in the ER table; otherwise
                                    ' field B3672 reopens it in the EK table. When neither is set,
                                    ' a new event is created on the address row.
                                    If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                                        If mdTools.IsNotEmpty(oIdentification.EventReference) Then
                                            If oProgress IsNot Nothing Then
                                                oProgress.Increment(1, mdGlobals._T("Aktualisiere Identifikationsereignis", Nothing))
                                            End If
                                            oEvent = New clArchiveManager(mDataBlock, New clRowIdentifier(oIdentification.EventReference, xtbl.ER.Table))
                                        End If
                                    Else
                                        If mdTools.IsNotEmpty(oIdentification.GetFieldData("B3672", Nothing).ValueString) Then
                                            If oProgress IsNot Nothing Then
                                                oProgress.Increment(1, mdGlobals._T("Aktualisiere Identifikationsereignis", Nothing))
                                            End If
                                            oEvent = New clArchiveManager(mDataBlock, New clRowIdentifier(oIdentification.GetFieldData("B3672", Nothing).ValueString, xtbl.EK.Table))
                                        End If
                                    End If
                                    If oEvent Is Nothing Then
                                        oEvent = New clArchiveManager(mDataBlock, New clRowIdentifier(oIdentification.AddressID, xtbl.AD.Table))
                                    End If


                                    oEvent.EventType = "DMS"
                                    oEvent.Subject = "Legitimation POSTIDENT"
                                    Dim oFn As New clFileName(oRecord.fileName)

                                    ' The Base64 document data is decoded, written to archive
                                    ' storage under a name the event derives from the record's
                                    ' file name and extension, and the returned location is
                                    ' converted with MakeArchivePath.
                                    oEvent.PrimaryFile.File = mdTools.MakeArchivePath(clArchiveStorage.WriteAllBytes(oEvent.GetFileName(oFn.FileName, oFn.Extension), Convert.FromBase64String(oRecord.documentData)))
                                    oEvent.PrimaryFile.DMSType = "Legitimation"
                                    oEvent.WebPublic = False
                                    oEvent.Archive()

                                    ' The event link is stored where the next run looks for it, so
                                    ' a repeated retrieval updates the same event instead of
                                    ' creating another one.
                                    If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                                        oIdentification.EventReference = oEvent.Identifier.Key
                                    Else
                                        oIdentification.SetField("B3672", oEvent.ID)
                                    End If
                                End If
                            Next
                        ' A decline sets bit 2, also bit 5 for video, and always bit 15, and marks
                        ' the case "abgelehnt". The provider's substatus code and description are
                        ' appended to the existing comment.
                        Case "declined" : 'Nein
                            oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 2)
                            If oProgress IsNot Nothing Then
                                oProgress.Increment(4, mdGlobals._T("Identifikation abgelaufen", Nothing))
                            End If
                            oIdentification.CaseStatus = "abgelehnt"
                            If oIdent.primaryIdent.identificationMethod = "video" Then
                                oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 5)
                            End If
                            oIdentification.Submitted = DateTime.Now
                            oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 15)
                            oIdentification.Comment = CreateIdentificationComment(oIdentification.Comment, mdTypes.MakeText(oIdent.primaryIdent.identificationStatus.subStatus.code), oIdent.primaryIdent.identificationStatus.subStatus.description)

                    End Select
                End If
        End Select
        ' Reached for every status except the early returns. The address is saved whenever it was
        ' loaded, whether or not GenerateChangedXML changed it.
        If oProgress IsNot Nothing Then
            oProgress.Increment(1, mdGlobals._T("Speichere Änderungen", Nothing))
        End If

        oIdentification.Save(mDataBlock)
        If oAddress IsNot Nothing Then
            oAddress.Save(mDataBlock)
        End If
    End Sub
#End Region

#Region "IDnow"

    ''' <summary>
    ''' Maps an IDnow result onto the identification, much like the PostIdent processor: an aborted
    ''' or cancelled result only adds a comment, review and fraud results set statuses and bits, and
    ''' success maps data back and archives one PDF from the downloaded zip. Then Submitted is set
    ''' from the provider's time and everything is saved.
    ''' </summary>
    Private Sub ProcessIdnowIdent(oIdentification As clIdentification, oIdent As ident.get.Response, Optional oProgress As clProgressCallback = Nothing)
        Dim oAddress As clAddress = Nothing
        If mdTools.IsNotEmpty(oIdentification.AddressID) Then
            oAddress = New clAddress(mDataBlock, oIdentification.AddressID)
        End If

        Select Case oIdent.identificationprocess.result

            ' ABORTED and CANCELED only append the provider's result and reason to the comment and
            ' save. Submitted stays untouched and the address is not saved.
            Case "ABORTED"
                oIdentification.Comment = CreateIdentificationComment(oIdentification.Comment, oIdent.identificationprocess.result, oIdent.identificationprocess.reason)
                oIdentification.Save(mDataBlock)
                Return
            Case "CANCELED"
                oIdentification.Comment = CreateIdentificationComment(oIdentification.Comment, oIdent.identificationprocess.result, oIdent.identificationprocess.reason)
                oIdentification.Save(mDataBlock)
                Return
            ' A pending review marks the case "vorlaeufig", then continues to the shared Submitted
            ' update and save.
            Case "REVIEW_PENDING"
                If oProgress IsNot Nothing Then
                    oProgress.Increment(4, mdGlobals._T("Identifikation verläufig bestätigt", Nothing))
                End If
                oIdentification.CaseStatus = "vorlaeufig"
            ' Both fraud states set bits 6 and 15 and mark the case "abgelehnt".
            Case "FRAUD_SUSPICION_PENDING", "FRAUD_SUSPICION_CONFIRMED"
                If oProgress IsNot Nothing Then
                    oProgress.Increment(4, mdGlobals._T("Identifikation abgelaufen", Nothing))
                End If
                oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 6)
                oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 15)
                oIdentification.CaseStatus = "abgelehnt"
            ' Success sets bit 6, and also bit 5 when the process type is "WEB";
            ' SUCCESS_DATA_CHANGED is treated the same way here.
            Case "SUCCESS", "SUCCESS_DATA_CHANGED"
                oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 6)
                If oIdent.identificationprocess.type = "WEB" Then
                    oIdentification.Verified = mdTools.SetBit(oIdentification.Verified, 5)
                End If
                If oProgress IsNot Nothing Then
                    oProgress.Increment(1, mdGlobals._T("Ident bestätigt", Nothing))
                End If
                oIdentification.CaseStatus = "bestaetigt"

                If oAddress IsNot Nothing Then
                    ' Data is mapped when the provider reports changed data, in debug mode, or
                    ' when either apply flag is on. A plain SUCCESS with both flags off outside
                    ' debug mode leaves ChangedData untouched.
                    If "SUCCESS_DATA_CHANGED".Equals(oIdent.identificationprocess.result) OrElse mdTools.DebugMode(True) OrElse _
                            oIDnowClient.IsApplayResultDataPerson() OrElse oIDnowClient.IsApplyResultDataIdentification() Then
                        oIdentification.ChangedData = MapDataIDnow(oIdent, oIdentification, oAddress, oIDnowClient.IsApplayResultDataPerson(), oIDnowClient.IsApplyResultDataIdentification())
                    End If
                End If
                If oProgress IsNot Nothing Then
                    oProgress.Increment(1, mdGlobals._TF("Rufe {0} Identifikationsdokumente ab", IdentClient.InterfaceName))
                End If
                ' The whole result zip is downloaded from the process href and its entries
                ' enumerated. Only the entry named exactly like attachments.pdf, and containing a
                ' dot, is archived, and the loop ends after it.
                For Each oEntry In mdZipUnZip.GetZipContentStreamEntries(New MemoryStream(oIDnowClient.DownloadIdentZip(oIdent.identificationprocess.href, GetIdentifiactionRelation(oIdentification))), Nothing)

                    If oEntry.Key.Contains(".") AndAlso oEntry.Key.Equals(oIdent.attachments.pdf) Then
                        If oProgress IsNot Nothing Then
                            oProgress.Increment(2, mdGlobals._T("Erstelle Identifikationsereignis", Nothing))
                        End If

                        Dim oEvent As clArchiveManager = Nothing
                        If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                            If mdTools.IsNotEmpty(oIdentification.EventReference) Then
                                If oProgress IsNot Nothing Then
                                    oProgress.Increment(1, mdGlobals._T("Aktualisiere Identifikationsereignis", Nothing))
                                End If
                                oEvent = New clArchiveManager(mDataBlock, New clRowIdentifier(oIdentification.EventReference, xtbl.ER.Table))
                            End If
                        Else
                            If mdTools.IsNotEmpty(oIdentification.GetFieldData("B3672", Nothing).ValueString) Then
                                If oProgress IsNot Nothing Then
                                    oProgress.Increment(1, mdGlobals._T("Aktualisiere Identifikationsereignis", Nothing))
                                End If
                                oEvent = New clArchiveManager(mDataBlock, New clRowIdentifier(oIdentification.GetFieldData("B3672", Nothing).ValueString, xtbl.EK.Table))
                            End If
                        End If
                        If oEvent Is Nothing Then
                            oEvent = New clArchiveManager(mDataBlock, New clRowIdentifier(oIdentification.AddressID, xtbl.AD.Table))
                        End If


                        oEvent.EventType = "DMS"
                        oEvent.Subject = "Legitimation IDnow"
                        Dim oFn As New clFileName(oIdent.attachments.pdf)

                        ' The zip entry's bytes are written as they are; unlike the PostIdent
                        ' path, no Base64 decoding is needed.
                        oEvent.PrimaryFile.File = mdTools.MakeArchivePath(clArchiveStorage.WriteAllBytes(oEvent.GetFileName(oFn.FileName, oFn.Extension), oEntry.Value))
                        oEvent.PrimaryFile.DMSType = "Legitimation"
                        oEvent.WebPublic = False
                        oEvent.Archive()

                        If mdGlobals.Settings.DBProps.UseCentralEvents.Value Then
                            oIdentification.EventReference = oEvent.Identifier.Key
                        Else
                            oIdentification.SetField("B3672", oEvent.ID)
                        End If

                        Exit For
                    End If
                Next
        End Select
        ' Every result that reaches this point, including review, fraud, success and any unlisted
        ' result, takes Submitted from the provider's identification time.
        oIdentification.Submitted = mdTypes.MakeDate(oIdent.identificationprocess.identificationtime, Nothing)
        'Adresse Speichern
        oIdentification.Save(mDataBlock)
        If oAddress IsNot Nothing Then
            oAddress.Save(mDataBlock)
        End If
    End Sub


    ''' <summary>
    ''' Collects only the values IDnow flags as differing into two fresh rows, one for the address
    ''' and one for the identification, then passes both to GenerateChangedXML. Person and address
    ''' values go to the address row, document values to the identification row.
    ''' </summary>
    Private Function MapDataIDnow(oIdent As mimevel.apiclient.ident.idnow.ident.get.Response, oIdentification As clIdentification, oAddress As clAddress, bSetFieldDataPerson As Boolean, _
                                  bSetFieldDataIdentification As Boolean) As String
        Dim oAdressDataChanged As clRowData = GetEmptyAddressRow(oAddress.Identifier)
        Dim oIdentificationDataChanged As clRowData = GetEmptyIdentificationRow(oIdentification.Identifier)

        'Adressdaten übernehmen
        If oIdent.userdata IsNot Nothing Then
            ProcessIDnowResultValue(oIdent.userdata.birthday, "B0833", oAdressDataChanged)
            ProcessIDnowResultValue(oIdent.userdata.firstname, "B0804", oAdressDataChanged)
            ProcessIDnowResultValue(oIdent.userdata.birthplace, "B0834", oAdressDataChanged)
            ProcessIDnowResultValue(oIdent.userdata.nationality, "B0608", oAdressDataChanged)
            ProcessIDnowResultValue(oIdent.userdata.gender, "B0802", oAdressDataChanged)
            ProcessIDnowResultValue(oIdent.userdata.lastname, "B0805", oAdressDataChanged)
            If oIdent.userdata.address IsNot Nothing Then
                ProcessIDnowResultValue(oIdent.userdata.address.zipcode, "B0809", oAdressDataChanged)
                ProcessIDnowResultValue(oIdent.userdata.address.country, "B0808", oAdressDataChanged)
                ProcessIDnowResultValue(oIdent.userdata.address.city, "B0810", oAdressDataChanged)

                ProcessIDnowResultValue(oIdent.userdata.address.street, "B0807", oAdressDataChanged)
                ' The street number is appended to the street with a space, so "Main St" and "5"
                ' give "Main St 5". When the street itself matched and was not stored, the field
                ' becomes just "5".
                ProcessAndAppendIDnowResultValue(oIdent.userdata.address.streetnumber, "B0807", oAdressDataChanged)

            End If

        End If

        'Identdaten übernehmen
        If oIdent.identificationdocument IsNot Nothing Then
            ProcessIDnowResultValue(oIdent.identificationdocument.country, "B3807", oIdentificationDataChanged)
            ProcessIDnowResultValue(oIdent.identificationdocument.number, "B3800", oIdentificationDataChanged)
            ProcessIDnowResultValue(oIdent.identificationdocument.issuedby, "B3804", oIdentificationDataChanged)
            ProcessIDnowResultValue(oIdent.identificationdocument.dateissued, "B3802", oIdentificationDataChanged)
            ProcessIDnowResultValue(oIdent.identificationdocument.type, "B3801", oIdentificationDataChanged)
            ProcessIDnowResultValue(oIdent.identificationdocument.validuntil, "B3803", oIdentificationDataChanged)
        End If
        Return GenerateChangedXML(oAdressDataChanged, oIdentificationDataChanged, oAddress, oIdentification, bSetFieldDataPerson, bSetFieldDataIdentification)

    End Function

    ''' <summary>
    ''' Same shape as the IDnow mapping. Contact data goes to the address row. From the document,
    ''' name, birth data and nationality also go to the address row, while type, number, dates,
    ''' authority, place and country go to the identification row.
    ''' </summary>
    Private Function MapDataPostIdent(oIdent As mimevel.apiclient.ident.postident.identcase.get.Response, oIdentification As clIdentification, oAddress As clAddress, bSetFieldDataPerson As Boolean, _
                                  bSetFieldDataIdentification As Boolean) As String
        Dim oAdressDataChanged As clRowData = GetEmptyAddressRow(oAddress.Identifier)
        Dim oIdentificationDataChanged As clRowData = GetEmptyIdentificationRow(oIdentification.Identifier)

        If oIdent.contactData IsNot Nothing Then
            ProcessPostIdentResultValue(oIdent.contactData.salutation, "B0802", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.contactData.title, "B0803", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.contactData.firstName, "B0804", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.contactData.lastName, "B0805", oAdressDataChanged)
            If oIdent.contactData.address IsNot Nothing Then
                ProcessPostIdentResultValue(oIdent.contactData.address.streetAddress, "B0807", oAdressDataChanged)
                ProcessPostIdentResultValue(oIdent.contactData.address.appendix, "B0806", oAdressDataChanged)
                ProcessPostIdentResultValue(oIdent.contactData.address.postalCode, "B0809", oAdressDataChanged)
                ProcessPostIdentResultValue(oIdent.contactData.address.city, "B0810", oAdressDataChanged)
                ProcessPostIdentResultValue(oIdent.contactData.address.country, "B0808", oAdressDataChanged)
            End If
        End If

        If oIdent.primaryIdent IsNot Nothing AndAlso oIdent.primaryIdent.identificationDocument IsNot Nothing Then
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.type, "B3801", oIdentificationDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.number, "B3800", oIdentificationDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.firstName, "B0804", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.lastName, "B0805", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.birthName, "B0836", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.birthDate, "B0833", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.birthPlace, "B0834", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.nationality, "B0608", oAdressDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.dateIssued, "B3802", oIdentificationDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.dateOfExpiry, "B3803", oIdentificationDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.authority, "B3804", oIdentificationDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.placeOfIssue, "B3805", oIdentificationDataChanged)
            ProcessPostIdentResultValue(oIdent.primaryIdent.identificationDocument.countryOfDocument, "B3807", oIdentificationDataChanged)
        End If

        Return GenerateChangedXML(oAdressDataChanged, oIdentificationDataChanged, oAddress, oIdentification, bSetFieldDataPerson, bSetFieldDataIdentification)

    End Function

#End Region
#Region "Common Methoden"
    ''' <summary>
    ''' The empty row carries the target row's identifier and holds only fields that are set
    ''' afterwards, so its field count shows whether the provider reported any difference.
    ''' </summary>
    Private Function GetEmptyAddressRow(ByVal riAD As clRowIdentifier) As clRowData
        Return New clRowData(riAD) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
    End Function

    Private Function GetEmptyIdentificationRow(ByVal riLE As clRowIdentifier) As clRowData
        Return New clRowData(riLE) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
    End Function

    ''' <summary>
    ''' Builds a &lt;changes&gt; document with &lt;old&gt; and &lt;new&gt; sections, each holding
    ''' &lt;person&gt; and/or &lt;identification&gt; elements keyed by WebFullID, and includes only
    ''' the parts that have fields. It then writes the new values into the live objects when the
    ''' matching flag is set. The result is Nothing when no field differed.
    ''' </summary>
    Private Function GenerateChangedXML(rdDataAD As clRowData, rdDataLE As clRowData, oAddress As clAddress, oIdentification As clIdentification,
                                        bSetFieldDataPerson As Boolean, bSetFieldDataIdentification As Boolean) As String
        '' Erzeugen der Änderungen in XMLForm
        Dim strChangedXML As String = ""
        If rdDataAD.Fields.Count > 0 OrElse rdDataLE.Fields.Count > 0 Then
            Dim oChanges As XElement = <changes>
                                           <old>
                                               <%= If(rdDataAD.Fields.Count > 0, <person key=<%= rdDataAD.WebFullID %>><%= GetOldChangedElement(rdDataAD, oAddress.Row) %></person>, Nothing) %>
                                               <%= If(rdDataLE.Fields.Count > 0, <identification key=<%= rdDataLE.WebFullID %>><%= GetOldChangedElement(rdDataLE, oIdentification.Row) %></identification>, Nothing) %>
                                           </old>
                                           <new>
                                               <%= If(rdDataAD.Fields.Count > 0, <person key=<%= rdDataAD.WebFullID %>><%= GetNewChangedElement(rdDataAD) %></person>, Nothing) %>
                                               <%= If(rdDataLE.Fields.Count > 0, <identification key=<%= rdDataLE.WebFullID %>><%= GetNewChangedElement(rdDataLE) %></identification>, Nothing) %>
                                           </new>
                                       </changes>
            strChangedXML = oChanges.ToString
        End If

        ' The properties are copied into Row before the field writes, and FillObject reads the row
        ' back afterwards, so the object's properties reflect the provider values.
        If bSetFieldDataIdentification Then
            oIdentification.FillRowFromProperties()
            For Each oField In rdDataLE.Fields
                oIdentification.SetField(rdDataLE.FieldData(oField, Nothing))
            Next
            oIdentification.FillObject(oIdentification.Row)
        End If

        ' The same property-to-row sync happens before the provider values are written into the
        ' address row.
        If bSetFieldDataPerson Then
            oAddress.FillRowFromProperties()
            For Each oField In rdDataAD.Fields
                oAddress.SetField(rdDataAD.FieldData(oField, Nothing))
            Next
            oAddress.FillRowFromProperties()
        End If

        Return If(mdTools.IsEmpty(strChangedXML), Nothing, strChangedXML)

    End Function

    ''' <summary>
    ''' Each changed field becomes an element named "_" plus its FieldID, e.g. "_B0804". Sorting by
    ''' FieldID gives the old and new rows the same element order.
    ''' </summary>
    Private Function GetNewChangedElement(rdNewData As clRowData) As XElement
        Dim oRow As XElement = <row></row>
        For Each fd As mdFieldmap.FieldMap.Entry In rdNewData.Fields.OrderBy(Function(oFieldEntry) oFieldEntry.FieldID)
            oRow.Add(New XElement("_" & fd.FieldID, rdNewData.FieldData(fd, Nothing).XmlValue))
        Next
        Return oRow
    End Function

    ''' <summary>
    ''' Walks the changed field list but reads each value from the current row, giving the values
    ''' that were there before the provider data was applied.
    ''' </summary>
    Private Function GetOldChangedElement(rdNewData As clRowData, rdOldData As clRowData) As XElement

        Dim oRow As XElement = <row></row>
        For Each fd As mdFieldmap.FieldMap.Entry In rdNewData.Fields.OrderBy(Function(oFieldEntry) oFieldEntry.FieldID)
            oRow.Add(New XElement("_" & fd.FieldID, rdOldData.FieldData(fd, Nothing).XmlValue))
        Next
        Return oRow
    End Function


    ''' <summary>
    ''' An existing comment gets a newline, a dashed separator line and another newline before the
    ''' new entry. From an empty comment, result "ABORTED" and reason "x" give just "Code: ABORTED",
    ''' a newline and "Description: x".
    ''' </summary>
    Private Function CreateIdentificationComment(strOldComment As String, strIssue As String, strDesciption As String) As String
        Dim strComment As String = mdTypes.MakeText(strOldComment)
        If mdTools.IsNotEmpty(strComment) Then
            strComment += vbNewLine & "----------------------------------------------" & vbNewLine
        End If
        Return strComment & "Code: " & strIssue & vbNewLine & "Description: " & strDesciption
    End Function
    ''' <summary>
    ''' Values whose status is MATCH or ORIGINAL, in upper or lower case, are skipped, so only
    ''' differing values reach the row. The document type is converted to a local key, e.g.
    ''' "PASSPORT" becomes "RP", and unknown types become an empty string.
    ''' </summary>
    Private Sub ProcessIDnowResultValue(oValue As mimevel.apiclient.ident.idnow.ident.get.ResultValue, strFieldID As String, oRow As clRowData)
        If oValue IsNot Nothing AndAlso Not oValue.status.IsAnyOf("MATCH", "ORIGINAL", "match", "original") Then
            If "B3801".Equals(strFieldID) Then
                oRow.SetFieldData(strFieldID, MapIDnowLegitimationDoc(oValue.value), False)
            Else
                oRow.SetFieldData(strFieldID, oValue.value, False)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same skip rule, but the new value is appended to what the field already holds, with a space
    ''' only when the field was non-empty.
    ''' </summary>
    Private Sub ProcessAndAppendIDnowResultValue(oValue As mimevel.apiclient.ident.idnow.ident.get.ResultValue, strFieldID As String, oRow As clRowData)
        If oValue IsNot Nothing AndAlso Not oValue.status.IsAnyOf("MATCH", "ORIGINAL", "match", "original") Then
            oRow.SetFieldData(strFieldID, oRow.FieldData(strFieldID, Nothing).ValueString & If(mdTools.IsNotEmpty(oRow.FieldData(strFieldID, Nothing).ValueString), " ", "") & oValue.value, False)
        End If
    End Sub

    ''' <summary>
    ''' PostIdent counterpart of the IDnow filter: the numeric document type is converted, e.g. "2"
    ''' becomes "RP", and any code it does not know becomes "XX".
    ''' </summary>
    Private Sub ProcessPostIdentResultValue(oValue As ResultValue, strFieldID As String, oRow As clRowData)
        If oValue IsNot Nothing AndAlso Not oValue.status.IsAnyOf("MATCH", "ORIGINAL", "match", "original") Then
            If "B3801".Equals(strFieldID) Then
                oRow.SetFieldData(strFieldID, MapPostIdentLegitimationDoc(oValue.value), False)
            Else
                oRow.SetFieldData(strFieldID, oValue.value, False)
            End If

        End If
    End Sub
#End Region

#Region "Result"
    ''' <summary>
    ''' Finds the relation by identification row and current client; the result can be Nothing when
    ''' no identification was created through this provider.
    ''' </summary>
    Private Function GetIdentifiactionRelation(oIdentification As clIdentification) As clInterfaceRelation
        Return clInterfaceRelation.GetRelation(mDataBlock, oIdentification.Identifier, IdentClient.InterfaceName, IdentClient.PartnerName)
    End Function
    ''' <summary>
    ''' Unlike ProcessIdent_int, the case is fetched with the relation and both flags false. The
    ''' response is serialised by Json.NET, whatever type it is.
    ''' </summary>
    Private Function GetRawIdentResult_Int(oIdentification As clIdentification) As String
        Dim oResponse As Object
        If oPostIdentClient IsNot Nothing Then
            oResponse = oPostIdentClient.GetIdentCase(oIdentification.CaseID, GetIdentifiactionRelation(oIdentification), False, False)
        ElseIf oIDnowClient IsNot Nothing Then
            oResponse = oIDnowClient.GetIdent(oIdentification.CaseID, GetIdentifiactionRelation(oIdentification))
        Else
            Return ""
        End If
        Return Newtonsoft.Json.JsonConvert.SerializeObject(oResponse, Newtonsoft.Json.Formatting.Indented)
    End Function

    ''' <summary>
    ''' For PostIdent, every "result" record of any MIME type is decoded into a dictionary keyed by
    ''' file name, so two records with the same name make Dictionary.Add throw. The entries are
    ''' zipped into memory, and Finish and Close run before ToArray. For IDnow the provider's own
    ''' zip is returned unchanged.
    ''' </summary>
    Private Function GetIdentDocuments_Int(oIdentification As clIdentification) As Byte()
        If oPostIdentClient IsNot Nothing Then
            Dim oResponse As identcase.get.Response = oPostIdentClient.GetIdentCase(oIdentification.CaseID, GetIdentifiactionRelation(oIdentification), True, True)
            Dim oEntries As New Dictionary(Of String, Byte())
            For Each oRecord In oResponse.primaryIdent.records
                If oRecord IsNot Nothing AndAlso "result".Equals(oRecord.type) Then
                    oEntries.Add(oRecord.fileName, Convert.FromBase64String(oRecord.documentData))

                End If
            Next
            Dim oMemoryStream As New MemoryStream()
            Dim oStream = mdZipUnZip.StreamZip(oMemoryStream, oEntries, Nothing)
            oStream.Finish()
            oStream.Close()
            Return oMemoryStream.ToArray()
        ElseIf oIDnowClient IsNot Nothing Then
            Dim oIdent As mimevel.apiclient.ident.idnow.ident.get.Response = oIDnowClient.GetIdent(oIdentification.CaseID, GetIdentifiactionRelation(oIdentification))
            Return oIDnowClient.DownloadIdentZip(oIdent.identificationprocess.href, GetIdentifiactionRelation(oIdentification))
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Wraps the row in an identification and delegates to the shared overload without process
    ''' information.
    ''' </summary>
    Public Shared Sub CreateIdent(oDataBlock As clDataBlock, rdIdentification As clRowData, Optional oSettings As clSettings.clWebSetting = Nothing)
        CreateIdent(oDataBlock, New clIdentification(oDataBlock, rdIdentification), oSettings, Nothing)
    End Sub

    ''' <summary>
    ''' An explicit setting is used first, but Verified bits 2, 6 and 10 each replace it, checked in
    ''' that order, so the last set bit wins: with bits 2 and 6 both set, IDnow is used. First()
    ''' throws when no setting of that category exists, and the error is rethrown with its message
    ''' appended.
    ''' </summary>
    Public Shared Sub CreateIdent(oDataBlock As clDataBlock, oIdentification As clIdentification, Optional oSettings As clSettings.clWebSetting = Nothing, Optional oProcessInformation As clIdentificationProcessInformation = Nothing)
        Dim oService As clIdentificationService = Nothing
        Try
            If oSettings IsNot Nothing Then
                oService = New clIdentificationService(oDataBlock, oSettings)
            End If
            If mdTools.IsBitSet(oIdentification.Verified, 2) Then
                oService = New clIdentificationService(oDataBlock, clSettings.clWebSettings.GetWebSettingsOfCategory("PostIdent").First())
            End If
            If mdTools.IsBitSet(oIdentification.Verified, 6) Then
                oService = New clIdentificationService(oDataBlock, clSettings.clWebSettings.GetWebSettingsOfCategory("IDnow").First())
            End If
            If mdTools.IsBitSet(oIdentification.Verified, 10) Then
                oService = New clIdentificationService(oDataBlock, clSettings.clWebSettings.GetWebSettingsOfCategory("Spider").First())
            End If
        Catch ex As Exception
            Throw New mimevel.common.Exceptions.MimevelException("Identprovider could not be initialized" & vbNewLine & ex.Message)
        End Try
        ' Reached when no setting was given and none of the three bits is set.
        If oService Is Nothing Then
            Throw New mimevel.common.Exceptions.MimevelException("Identprovider could not be initialized")
        End If
        oService.CreateIdent_int(oIdentification, oProcessInformation)
    End Sub

    ''' <summary>
    ''' Returns Nothing, with a logged warning, when no PostIdent setting exists, and also when the
    ''' identification has no case id. Otherwise the case is fetched without any relation.
    ''' </summary>
    Public Shared Function GetIdentPostIdent(oIdentification As clIdentification, Optional oSettings As clSettings.clWebSetting = Nothing) As identcase.get.Response
        Try
            If oSettings Is Nothing Then
                oSettings = clSettings.clWebSettings.GetWebSettingsOfCategory("PostIdent").First()
            End If
        Catch ex As Exception
            mdLogger.LogWarning("clIdentificationService", "No PostIdent Settings configured", ex.StackTrace)
            Return Nothing
        End Try
        If mdTools.IsEmpty(oIdentification.CaseID) Then
            Return Nothing
        End If
        Return mdRestClients.GetRestClient(Of PostIdentClient)(oSettings).GetIdentCase(oIdentification.CaseID, Nothing, True, True)
    End Function
    ''' <summary>
    ''' Same rules as the PostIdent lookup, for IDnow.
    ''' </summary>
    Public Shared Function GetIdentIDnow(oIdentification As clIdentification, Optional oSettings As clSettings.clWebSetting = Nothing) As mimevel.apiclient.ident.idnow.ident.get.Response
        Try
            If oSettings Is Nothing Then
                oSettings = clSettings.clWebSettings.GetWebSettingsOfCategory("IDnow").First()
            End If
        Catch ex As Exception
            mdLogger.LogWarning("clIdentificationService", "No IDnow Settings configured", ex.StackTrace)
            Return Nothing
        End Try
        If mdTools.IsEmpty(oIdentification.CaseID) Then
            Return Nothing
        End If
        Return mdRestClients.GetRestClient(Of IDnowClient)(oSettings).GetIdent(oIdentification.CaseID, Nothing)
    End Function
    ''' <summary>
    ''' Falls back to the identification's own provider settings; returns Nothing when none can be
    ''' found.
    ''' </summary>
    Public Shared Function GetIdentDocuments(oDataBlock As clDataBlock, oIdentification As clIdentification, Optional oSettings As clSettings.clWebSetting = Nothing) As Byte()
        If oSettings Is Nothing Then
            oSettings = oIdentification.GetIdentProviderSettings()
        End If
        If oSettings IsNot Nothing Then
            Dim oService As New clIdentificationService(oDataBlock, oSettings)
            Return oService.GetIdentDocuments(oIdentification)
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Same settings fallback as GetIdentDocuments, returning the provider response as JSON.
    ''' </summary>
    Public Shared Function GetIdentRaw(oDataBlock As clDataBlock, oIdentification As clIdentification, Optional oSettings As clSettings.clWebSetting = Nothing) As String
        If oSettings Is Nothing Then
            oSettings = oIdentification.GetIdentProviderSettings()
        End If
        If oSettings IsNot Nothing Then
            Dim oService As New clIdentificationService(oDataBlock, oSettings)
            Return oService.GetRawIdentResult(oIdentification)
        End If
        Return Nothing
    End Function
#End Region

#Region "DMSTypen"
    ''' <summary>
    ''' Local two-letter document keys. The mapping functions below translate them to and from
    ''' provider codes, and "XX" is returned for PostIdent codes with no match.
    ''' </summary>
    Public Const IDENTITY_DOCUMENT_UNKNOWN As String = "XX"
    Public Const IDENTITY_DOCUMENT_IDCARD As String = "PA"
    Public Const IDENTITY_DOCUMENT_PASSPORT As String = "RP"
    Public Const IDENTITY_DOCUMENT_TEMPORARY_IDCARD As String = "VP"
    Public Const IDENTITY_DOCUMENT_TEMPORARY_PASSPORT As String = "VR"
    Public Const IDENTITY_DOCUMENT_STATELESS_PASSPORT As String = "RS"
    Public Const IDENTITY_DOCUMENT_REFUGEE_PASSPORT As String = "RF"
    Public Const IDENTITY_DOCUMENT_FOREIGNER_PASSPORT As String = "RA"
    Public Const IDENTITY_DOCUMENT_SERVICE_PASSPORT As String = "SP"
    Public Const IDENTITY_DOCUMENT_DIPLOMATIC_PASSPORT As String = "DP"
    Public Const IDENTITY_DOCUMENT_MINISTERIAL_PASSPORT As String = "MP"
    Public Const IDENTITY_DOCUMENT_MINISTERIAL_DIPLOMATIC_PASSPORT As String = "MD"
    Public Const IDENTITY_DOCUMENT_DRIVING_LICENCE As String = "FE"
    Public Const IDENTITY_DOCUMENT_RESIDENCE_PERMIT As String = "AT"
#End Region

    ''' <summary>
    ''' The numeric values double as PostIdent document codes: MapLegitimationKeyToPostIdentDocType
    ''' sends the integer value as a string, and MapPostIdentLegitimationDoc reads the same numbers
    ''' back.
    ''' </summary>
    Public Enum enIdentificationDocument
        <Description("Undefiniert")> enUnknown = -1
        <Description("Personalausweis")> enIdCard = 1
        <Description("Reisepass")> enPassport = 2
        <Description("Aufenthaltstitel")> enResidencePermit = 3
        <Description("Verläufiger Personalausweis")> enTemporaryIdCard = 4
        <Description("Vorläufiger Reisepass")> enTemporaryPassport = 5
        <Description("Reiseausweis Staatenloser")> enPassportStateLess = 6
        <Description("Reiseausweis Flüchtling")> enPassportRefugee = 7
        <Description("Reiseausweis Ausländer")> enPassportForeigner = 8
        <Description("Servicepass")> enServicePassport = 9
        <Description("Diplomatenpass")> enDiplomaticPassport = 10
        <Description("Offizieller Pass")> enOfficialPassport = 11

    End Enum
    ''' <summary>
    ''' Only the four listed IDnow document names are recognised; anything else, including Nothing,
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function MapIDnowLegitimationDoc(ByVal strDocumentKey As String) As String
        Select Case strDocumentKey
            Case "IDCARD" : Return IDENTITY_DOCUMENT_IDCARD
            Case "PASSPORT" : Return IDENTITY_DOCUMENT_PASSPORT
            Case "RESIDENCE_PERMIT" : Return IDENTITY_DOCUMENT_RESIDENCE_PERMIT
            Case "DRIVERS_LICENSE" : Return IDENTITY_DOCUMENT_DRIVING_LICENCE
            Case Else : Return ""
        End Select

    End Function

    ''' <summary>
    ''' Reverse of MapIDnowLegitimationDoc for the same four keys; any other local key gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function MapLegitimationKeyToIdnowDocType(ByVal strDocumentType As String) As String
        Select Case strDocumentType
            Case IDENTITY_DOCUMENT_IDCARD : Return "IDCARD"
            Case IDENTITY_DOCUMENT_PASSPORT : Return "PASSPORT"
            Case IDENTITY_DOCUMENT_RESIDENCE_PERMIT : Return "RESIDENCE_PERMIT"
            Case IDENTITY_DOCUMENT_DRIVING_LICENCE : Return "DRIVERS_LICENSE"
            Case Else : Return ""
        End Select

    End Function
    ''' <summary>
    ''' The key is converted to an integer first; case 3 comes last but the values are distinct, so
    ''' order does not matter. "11" gives "MP", and any value outside 1 to 11 gives "XX".
    ''' </summary>
    Public Shared Function MapPostIdentLegitimationDoc(ByVal strDocumentKey As String) As String
        Select Case mdTypes.MakeInt(strDocumentKey)
            Case 1 : Return IDENTITY_DOCUMENT_IDCARD
            Case 2 : Return IDENTITY_DOCUMENT_PASSPORT
            Case 4 : Return IDENTITY_DOCUMENT_TEMPORARY_IDCARD
            Case 5 : Return IDENTITY_DOCUMENT_TEMPORARY_PASSPORT
            Case 6 : Return IDENTITY_DOCUMENT_STATELESS_PASSPORT
            Case 7 : Return IDENTITY_DOCUMENT_REFUGEE_PASSPORT
            Case 8 : Return IDENTITY_DOCUMENT_FOREIGNER_PASSPORT
            Case 9 : Return IDENTITY_DOCUMENT_SERVICE_PASSPORT
            Case 10 : Return IDENTITY_DOCUMENT_DIPLOMATIC_PASSPORT
            Case 11 : Return IDENTITY_DOCUMENT_MINISTERIAL_PASSPORT
            Case 3 : Return IDENTITY_DOCUMENT_RESIDENCE_PERMIT
            Case Else : Return IDENTITY_DOCUMENT_UNKNOWN
        End Select
    End Function

    ''' <summary>
    ''' "MP" maps to enOfficialPassport and gives "11". Keys without a PostIdent code, such as "FE"
    ''' or "XX", return Nothing.
    ''' </summary>
    Public Shared Function MapLegitimationKeyToPostIdentDocType(ByVal strDocumentKey As String) As String
        Select Case strDocumentKey
            Case IDENTITY_DOCUMENT_IDCARD : Return mdTypes.MakeInt(enIdentificationDocument.enIdCard).ToString()
            Case IDENTITY_DOCUMENT_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enPassport).ToString()
            Case IDENTITY_DOCUMENT_TEMPORARY_IDCARD : Return mdTypes.MakeInt(enIdentificationDocument.enTemporaryIdCard).ToString()
            Case IDENTITY_DOCUMENT_TEMPORARY_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enTemporaryPassport).ToString()
            Case IDENTITY_DOCUMENT_STATELESS_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enPassportStateLess).ToString()
            Case IDENTITY_DOCUMENT_REFUGEE_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enPassportRefugee).ToString()
            Case IDENTITY_DOCUMENT_FOREIGNER_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enPassportForeigner).ToString()
            Case IDENTITY_DOCUMENT_SERVICE_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enServicePassport).ToString()
            Case IDENTITY_DOCUMENT_DIPLOMATIC_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enDiplomaticPassport).ToString()
            Case IDENTITY_DOCUMENT_MINISTERIAL_PASSPORT : Return mdTypes.MakeInt(enIdentificationDocument.enOfficialPassport).ToString()
            Case IDENTITY_DOCUMENT_RESIDENCE_PERMIT : Return mdTypes.MakeInt(enIdentificationDocument.enResidencePermit).ToString()
            Case Else : Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Optional URLs for a PostIdent case. Empty properties are skipped when the request is built,
    ''' and passing this object at all suppresses the configured webhook fallback.
    ''' </summary>
    Public Class clIdentificationProcessInformation
        Public Property WebHookUrl As String
        Public Property SuccessUrl As String
        Public Property ErrorUrl As String
    End Class

End Class
