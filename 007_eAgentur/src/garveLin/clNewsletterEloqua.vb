' Connects the newsletter base class to a remote marketing service's REST and bulk APIs for
' contact management. Init turns the site name, user name and password settings into a Basic
' authorization value in mstrToken. The first read of RestApiUrl or BulkApiUrl calls InitUrls,
' which uses that token to ask the login endpoint for the account's API base addresses. Contact
' methods send JSON through SendAuthorizedRequest and convert clNewsletterContact to and from the
' remote field names with dictJsonMapping, in GetJsonFromContact and GetObjectFromJson. So Init
' must have set mstrToken before any request, URL discovery included.
Imports eAgentur
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Namespace Global.garveLin
    Public Class clNewsletterEloqua
        Inherits clNewsletterBase

        ''' <summary>
        ''' Maps contact property names to the remote JSON names. Both constructors fill it with the
        ''' same eight pairs, and the serialization and deserialization resolvers both read it.
        ''' </summary>
        Protected Overrides Property dictJsonMapping As Dictionary(Of String, String)

        Public Overrides ReadOnly Property ProviderType As String
            Get
                Return "Eloqua"
            End Get
        End Property

        ''' <summary>
        ''' Cached REST base URL. An empty value means discovery has not yet run or returned no REST
        ''' address, so each read of RestApiUrl triggers InitUrls until a value is stored.
        ''' </summary>
        Private mstrRestApiUrl As String
        Private ReadOnly Property RestApiUrl As String
            Get
                If mdTools.IsEmpty(mstrRestApiUrl) Then
                    InitUrls()
                End If
                Return mstrRestApiUrl
            End Get
        End Property

        Private mstrBulkApiUrl As String
        Private ReadOnly Property BulkApiUrl As String
            Get
                If mdTools.IsEmpty(mstrBulkApiUrl) Then
                    InitUrls()
                End If
                Return mstrBulkApiUrl
            End Get
        End Property

        ''' <summary>
        ''' Replaces the base class's default monitored field list with these nine IDs.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultMonitoredFieldIDs As String()
            Get
                Return New String() {"B0822", "B0821", "B0804", "B0805", "B0807", "B0810", "B0824", "B0809", "B0883"}
            End Get
        End Property

        ''' <summary>
        ''' Login endpoint that InitUrls queries to learn the account-specific API base addresses.
        ''' </summary>
        Const Eloqua_LoginUrl As String = "https://login.eloqua.com/id"

        ''' <summary>
        ''' Full Authorization header value, including the "Basic " prefix, built in Init and passed
        ''' to every request.
        ''' </summary>
        Protected mstrToken As String

        Public Sub New(ByVal oDatablock As clDataBlock, ByVal oSettings As clSettings.clWebSetting)
            MyBase.New(oDatablock, oSettings)
            ' The JSON mapping is set after the base constructor, so the pairs are present once
            ' construction finishes.
            dictJsonMapping = New Dictionary(Of String, String) From {
                {"Id", "id"}, {"Email", "emailAddress"}, {"FirstName", "firstName"}, {"LastName", "lastName"}, {"Address", "address1"}, {"City", "city"}, {"Phone", "businessPhone"}, {"PLZ", "postalCode"}
                }
        End Sub

        Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strCustomer As String)
            MyBase.New(oDataBlock, strCustomer)
            dictJsonMapping = New Dictionary(Of String, String) From {
                {"Id", "id"}, {"Email", "emailAddress"}, {"FirstName", "firstName"}, {"LastName", "lastName"}, {"Address", "address1"}, {"City", "city"}, {"Phone", "businessPhone"}, {"PLZ", "postalCode"}
                }
        End Sub

        ''' <summary>
        ''' Fetches one contact by remote id. A JSON conversion failure is logged and gives Nothing.
        ''' Failures in the request itself are not caught here and reach the caller.
        ''' </summary>
        Public Overrides Function GetContact(strId As String) As clNewsletterContact
            Dim oResponse As HttpWebResponse = SendAuthorizedRequest($"{RestApiUrl}/data/contact/{strId}", mstrToken,
                                                                     "GET", Nothing, "application/json")
            Dim strJson As String = XPEInetTransfer.clInetTransfer.ReadResponse(oResponse)
            Try
                Return GetObjectFromJson(Of clNewsletterContact)(strJson)
            Catch ex As Exception
                mdLogger.LogException($"{ProviderType} Get Contact", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Finds a contact by email address and returns it, or Nothing if none matches. The search
        ''' list is used only to get the first match's id. A second call through GetContact then
        ''' loads the full record, including fieldValues. Any failure is logged and gives Nothing.
        ''' </summary>
        Public Overrides Function GetContactByEmail(ByVal strEmailAddress As String) As clNewsletterContact
            Try
                Using oResponse As HttpWebResponse = SendAuthorizedRequest($"{RestApiUrl}/data/contacts?search=emailAddress={mdEService.UrlEncode(strEmailAddress)}", mstrToken,
                                                                           "GET", Nothing, "application/json")


                    Dim strJson As String = XPEInetTransfer.clInetTransfer.ReadResponse(oResponse)
                    Dim jOutput As JObject = JObject.Parse(strJson)
                    Dim jElements As JArray = jOutput("elements")
                    ' If several contacts share the address, the first element in the response
                    ' order wins.
                    If jElements.Count > 0 Then
                        Return GetContact(mdTypes.MakeText(jElements.First("id")))
                    Else
                        Return Nothing
                    End If
                End Using
            Catch ex As Exception
                mdLogger.LogException($"{ProviderType} Get Contact", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Shape of the contact list response: the contacts sit in its "elements" array.
        ''' </summary>
        Public Class clContactWrapper
            Public elements As List(Of clNewsletterContact)
        End Class

        ''' <summary>
        ''' Passes the paging values through unchanged. For example, nCount=100 and nPage=2 request
        ''' "count=100&amp;page=2". A conversion failure gives an empty list, not Nothing.
        ''' </summary>
        Public Overrides Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) _
        As IEnumerable(Of clNewsletterContact)
            Dim oResponse As HttpWebResponse = SendAuthorizedRequest(
                $"{RestApiUrl}/data/contacts?count={CStr(nCount)}&page={CStr(nPage)}", mstrToken,
                "GET", Nothing, "application/json")
            Dim strJson As String = XPEInetTransfer.clInetTransfer.ReadResponse(oResponse)
            Try
                Return GetObjectFromJson(Of clContactWrapper)(strJson).elements
            Catch ex As Exception
                mdLogger.LogException($"{ProviderType} Get Contacts", ex)
                Return New List(Of clNewsletterContact)
            End Try
        End Function

        ''' <summary>
        ''' Creates a contact and returns the id read from the response's "/id". If the service
        ''' rejects the address as a duplicate, the existing contact's id is returned instead, so
        ''' callers still get a usable id.
        ''' </summary>
        Public Overrides Function AddContact(oNewsletterContact As clNewsletterContact) As String
            Dim strJson As String = GetJsonFromContact(oNewsletterContact)
            Dim request As Byte() = Encoding.UTF8.GetBytes(strJson)
            Try
                Using oPostResponse As HttpWebResponse = SendAuthorizedRequest(RestApiUrl + "/data/contact", mstrToken, "POST", request, "application/json")
                    Dim strResponse As String = XPEInetTransfer.clInetTransfer.ReadResponse(oPostResponse)
                    mdTracer.Trace($"EloquaNewsletter.UpdateContact", strResponse, "")
                    Return mdTypes.MakeText(clJSON.ParseJSON(strResponse).getObject("/id"))
                End Using
            Catch webEx As WebException
                Using oPostResponse As HttpWebResponse = webEx.Response
                    ' A 409 body is a JSON array of error objects. Only a uniqueness violation on
                    ' emailAddress leads to the lookup by email; any other 409 or other error
                    ' falls through to Nothing.
                    If oPostResponse.StatusCode = 409 Then
                        Dim strResponse As String = XPEInetTransfer.clInetTransfer.ReadResponse(oPostResponse)
                        Dim jErrors As JArray = JArray.Parse(strResponse)
                        For Each oError As JToken In jErrors
                            If mdTypes.MakeText(oError("type")) = "ObjectValidationError" AndAlso mdTypes.MakeText(oError("property")) = "emailAddress" _
                               AndAlso mdTypes.MakeText(oError("requirement")("type")) = "UniquenessRequirement" Then
                                Return GetContactByEmail(oNewsletterContact.Email)?.Id
                            End If
                        Next oError
                    End If
                End Using
            End Try
            ' Reached only after a WebException that was not the duplicate-email case.
            Return Nothing
        End Function

        ''' <summary>
        ''' Replaces the remote contact with the full serialized contact. The response is only
        ''' traced, and request errors reach the caller.
        ''' </summary>
        Public Overrides Sub UpdateContact(strId As String, ByVal oNewsletterContact As clNewsletterContact)
            Dim strJson As String = GetJsonFromContact(oNewsletterContact)
            Dim request As Byte() = Encoding.UTF8.GetBytes(strJson)
            Using oPostResponse As HttpWebResponse = SendAuthorizedRequest(RestApiUrl + "/data/contact/" + strId, mstrToken, "PUT", request, "application/json")
                Dim strResponse As String = XPEInetTransfer.clInetTransfer.ReadResponse(oPostResponse)
                mdTracer.Trace($"{ProviderType}.UpdateContact", strResponse, "")
            End Using
        End Sub

        ''' <summary>
        ''' Uses the contact's own Id as the target, so Id must already hold the remote id.
        ''' </summary>
        Public Overrides Sub UpdateContact(ByVal oNewsletterContact As clNewsletterContact)
            UpdateContact(oNewsletterContact.Id, oNewsletterContact)
        End Sub

        ''' <summary>
        ''' The response body is ignored; closing it releases the connection.
        ''' </summary>
        Public Overrides Sub DeleteContact(strId As String)
            Dim oResponse As HttpWebResponse = SendAuthorizedRequest(RestApiUrl + "/data/contact/" + strId, mstrToken, "DELETE", Nothing, "application/json")
            oResponse.Close()
        End Sub

        Public Overrides Sub DeleteContact(ByVal oNewsletterContact As clNewsletterContact)
            DeleteContact(oNewsletterContact.Id)
        End Sub

        ''' <summary>
        ''' Collects email addresses from a bulk export. It reads the filter named "Unsubscribed_"
        ''' plus the list id and defines an export of email addresses for contacts in that filter.
        ''' It then posts the export, posts a sync for it, polls the sync and finally reads the
        ''' sync's data. The result keys are running numbers as text, so three addresses give keys
        ''' "1", "2" and "3".
        ''' </summary>
        Public Overrides Function GetDesubscribers(ByVal strListId As String, Optional dSince As Date = #1/1/1900#) _
            As Dictionary(Of String, String)
            Dim dictEmailAddresses = New Dictionary(Of String, String)()

            Dim oResponse As HttpWebResponse = SendAuthorizedRequest(BulkApiUrl + "/contacts/filters?q=name=Unsubscribed_" + strListId, mstrToken, "GET", Nothing, "application/json")
            Dim strResponse As String = XPEInetTransfer.clInetTransfer.ReadResponse(oResponse)
            ' Takes the statement of the first filter returned for that name.
            Dim strUnsubscribedFilterStatement As String = clJSON.ParseJSON(strResponse).GetValue("/items/0/statement")

            Dim strJson As String
            Dim jExportDefinition As New JObject()
            jExportDefinition.Add("name", "Contact Export - Subscribed to Newsletter")
            Dim jFields As New JObject()
            jFields.Add("EmailAddress", "{{Contact.Field(C_EmailAddress)}}")
            jExportDefinition.Add("fields", jFields)
            ' Wraps the filter statement in EXISTS('...') to form the export filter.
            jExportDefinition.Add("filter", $"EXISTS('{strUnsubscribedFilterStatement}')")

            Dim requestBytes As Byte()
            strJson = jExportDefinition.ToString
            requestBytes = Encoding.UTF8.GetBytes(strJson)

            Dim strExportUri As String
            Dim strSyncUri As String
            Dim intStatus As Integer

            ' The export response gives the export's uri, which the sync definition below must
            ' reference.
            Using oExportResponse As WebResponse = SendAuthorizedRequest(BulkApiUrl + "/contacts/exports", mstrToken, "POST", requestBytes,
                                                    "application/json")
                strResponse = XPEInetTransfer.clInetTransfer.ReadResponse(oExportResponse)
                mdTracer.Trace($"NewsletterEloqua.GetDesubscribers:ContactsExports:", strResponse, "")
                strExportUri = clJSON.ParseJSON(strResponse).GetValue("/uri")

                Dim jSyncDefinition As New JObject()
                jSyncDefinition.Add("syncedInstanceUri", strExportUri)
                strJson = jSyncDefinition.ToString
                requestBytes = Encoding.UTF8.GetBytes(strJson)

                Using oSyncResponse As WebResponse = SendAuthorizedRequest(BulkApiUrl + "/syncs", mstrToken, "POST", requestBytes, "application/json")
                    strResponse = XPEInetTransfer.clInetTransfer.ReadResponse(oSyncResponse)
                    strSyncUri = clJSON.ParseJSON(strResponse).GetValue("/uri")

                    intStatus = 0
                    ' Checks the sync status every 100 ms. The loop ends only once the status
                    ' request answers 200 OK; only then is the data read.
                    While intStatus <> HttpStatusCode.OK
                        Threading.Thread.Sleep(100)
                        Using oSyncStatusResponse As HttpWebResponse = SendAuthorizedRequest(BulkApiUrl + strSyncUri, mstrToken, "GET", Nothing, "application/json")
                            intStatus = CInt(oSyncStatusResponse.StatusCode)
                        End Using
                    End While
                End Using

                ' The data lives under the sync uri plus "/data". A response without "items"
                ' leaves the dictionary empty.
                Using oSyncDataResponse As WebResponse = SendAuthorizedRequest(BulkApiUrl + strSyncUri + "/data", mstrToken, "GET", Nothing, "application/json")
                    strResponse = XPEInetTransfer.clInetTransfer.ReadResponse(oSyncDataResponse)
                    mdTracer.Trace($"{ProviderType}.GetDesubscribers:DataResponse:", strResponse, "")
                    Dim jItems As JToken = JObject.Parse(strResponse).GetValue("items")
                    If Not jItems Is Nothing Then
                        ' "EmailAddress" must match the key chosen for the export field above, or
                        ' GetValue finds nothing.
                        Dim matchingClients As IEnumerable(Of String) = jItems.ToArray().Select(Function(oItem) CType(oItem, JObject).GetValue("EmailAddress").ToString)
                        Dim i As Integer = 0
                        For Each strClientEmail As String In matchingClients
                            i += 1
                            ' The counter starts at 1 and keeps keys unique even when the same
                            ' address appears twice.
                            dictEmailAddresses.Add(mdTypes.MakeText(i), strClientEmail)
                        Next
                    End If
                End Using
            End Using
            Return dictEmailAddresses
        End Function

        ''' <summary>
        ''' Returns the raw JSON of the contact field definitions, or Nothing after logging a
        ''' failure.
        ''' </summary>
        Public Function GetContactFields() As String
            Try
                Using oResposne As HttpWebResponse = SendAuthorizedRequest(RestApiUrl + "/assets/contact/fields", mstrToken,
                                  "GET", Nothing, "application/json")

                    Return XPEInetTransfer.clInetTransfer.ReadResponse(oResposne)

                End Using
            Catch ex As Exception
                mdLogger.LogException($"{ProviderType} Get Contact", ex)
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Wraps the single contact in an array so both entry points share SetSubscriptions.
        ''' </summary>
        Public Overrides Sub UpdateSubscribtion(ByVal oContact As clNewsletterContact)
            SetSubscriptions(New clNewsletterContact() {oContact})

        End Sub

        Public Overrides Sub UpdateSubscribtions(ByVal colContacts As IEnumerable(Of clNewsletterContact))
            SetSubscriptions(colContacts)
        End Sub

        ''' <summary>
        ''' Writes one subscription record for each pair of contact and entry in
        ''' mcolSubscriberLists. The entry key is the email group id. The entry value is passed with
        ''' the contact's OptIn to mdTools.IsBitSet to decide isSubscribed. Group names are fetched
        ''' once per group and kept in dictGroupName for this call only. For example, 2 contacts and
        ''' 3 groups make 3 name lookups and 6 PUT requests.
        ''' </summary>
        Private Sub SetSubscriptions(ByVal colContacts As IEnumerable(Of clNewsletterContact))
            Dim dictGroupName As New Dictionary(Of String, String)
            For Each oContact As clNewsletterContact In colContacts
                For Each oEmailGroup As KeyValuePair(Of String, Integer) In mcolSubscriberLists
                    ' Determine the name of the emailGroup by id to populate the json
                    If Not dictGroupName.ContainsKey(oEmailGroup.Key) Then
                        Using oGroupResponse As WebResponse = SendAuthorizedRequest(
                            RestApiUrl + "/assets/email/group/" + oEmailGroup.Key,
                            mstrToken, "GET", Nothing, "application/json")
                            Dim strGroupJson As String = XPEInetTransfer.clInetTransfer.ReadResponse(oGroupResponse)
                            dictGroupName(oEmailGroup.Key) = clJSON.ParseJSON(strGroupJson).GetValue("/name")
                        End Using
                    End If

                    ' The body names the record type, the contact and the subscribed state; the
                    ' group object is added below.
                    Dim jAuth As New JObject()
                    jAuth.Add("type", "ContactEmailSubscription")
                    jAuth.Add("contactId", oContact.Id)
                    jAuth.Add("isSubscribed", mdTools.IsBitSet(oContact.OptIn, oEmailGroup.Value))

                    Dim jEmailGroup As New JObject()
                    jEmailGroup.Add("id", oEmailGroup.Key)
                    jEmailGroup.Add("name", dictGroupName(oEmailGroup.Key))
                    ' The group object carries the id, the name just looked up and a "minimal"
                    ' depth.
                    jEmailGroup.Add("depth", "minimal")

                    jAuth.Add("emailGroup", jEmailGroup)

                    Dim strJson As String = jAuth.ToString
                    Dim request As Byte() = Encoding.UTF8.GetBytes(strJson)
                    ' The target path combines contact id and group id, so oContact.Id must hold
                    ' the remote id.
                    Using oAuth As WebResponse = SendAuthorizedRequest(
                            RestApiUrl + "/data/contact/" + oContact.Id + "/email/group/" & oEmailGroup.Key + "/subscription",
                            mstrToken,
                            "PUT", request, "application/json")
                        Dim strResponse As String = XPEInetTransfer.clInetTransfer.ReadResponse(oAuth)
                        mdTracer.Trace($"{ProviderType}.SetSubscriptions", strResponse, "")
                    End Using
                Next oEmailGroup
            Next oContact
        End Sub


        Protected Overrides Sub Init()
            MyBase.Init()
            Dim strUsername As String = mdTypes.MakeText(moSettings.GetSetting("username"))
            Dim strPassword As String = mdTypes.MakeText(moSettings.GetSetting("password"))
            Dim strSitename As String = mdTypes.MakeText(moSettings.GetSetting("siteName"))
            mstrToken = "Basic " + Convert.ToBase64String(
                Text.Encoding.UTF8.GetBytes(strSitename + "\" + strUsername + ":" + strPassword))

        End Sub


        ''' <summary>
        ''' Reads the REST and bulk URL templates from the login response. "{version}" becomes 1.0
        ''' for REST and 2.0 for bulk, and the last character is dropped. So a template ending in
        ''' "/{version}/" ends in "/1.0", and callers append paths that start with "/". An empty
        ''' template leaves its field unset.
        ''' </summary>
        Private Sub InitUrls()
            Dim oResponse As HttpWebResponse = SendAuthorizedRequest(Eloqua_LoginUrl, mstrToken, "GET", Nothing, "application/json")
            Dim strJson As String = XPEInetTransfer.clInetTransfer.ReadResponse(oResponse)
            Dim strRestApiUrl As String = clJSON.ParseJSON(strJson).GetValue("/urls/apis/rest/standard")
            If strRestApiUrl <> "" Then
                mstrRestApiUrl = Replace(strRestApiUrl, "{version}", "1.0")
                mstrRestApiUrl = mstrRestApiUrl.Substring(0, mstrRestApiUrl.Length - 1)
            End If
            Dim strBulkApiUrl As String = clJSON.ParseJSON(strJson).GetValue("/urls/apis/rest/bulk")
            If strBulkApiUrl <> "" Then
                mstrBulkApiUrl = Replace(strBulkApiUrl, "{version}", "2.0")
                mstrBulkApiUrl = mstrBulkApiUrl.Substring(0, mstrBulkApiUrl.Length - 1)
            End If
        End Sub

        ''' <summary>
        ''' Serializes the mapped contact properties, leaving out null values. It then builds a
        ''' "fieldValues" array from CustomFields and inserts it just before the closing brace. For
        ''' example, {"id":"5"} with field 100="x" becomes
        ''' {"id":"5","fieldValues":[{"id":"100","value":"x","type":"FieldValue"}]}.
        ''' </summary>
        Public Overrides Function GetJsonFromContact(ByVal oNewsletterContact As clNewsletterContact) As String
            Dim strJson As String = JsonConvert.SerializeObject(oNewsletterContact, Formatting.None,
                                                                 New JsonSerializerSettings _
                                                               With {.NullValueHandling = NullValueHandling.Ignore,
                                                                     .ContractResolver =
                                                                         New clNewsletterContact.SerializationMappingResolver(dictJsonMapping, True)})

            Dim lstCustomFields As New List(Of CustomField)
            For Each kvpField As KeyValuePair(Of String, String) In oNewsletterContact.CustomFields
                ' In VB, comparing a string with Nothing treats empty text as equal. So entries
                ' with an empty key or value are skipped, not only null ones.
                If kvpField.Value <> Nothing AndAlso kvpField.Key <> Nothing Then
                    lstCustomFields.Add(New CustomField(kvpField.Key, kvpField.Value, "FieldValue"))
                End If
            Next
            Dim strCustomFields As String =
                "," & """fieldValues"":" & JsonConvert.SerializeObject(lstCustomFields, Formatting.None,
                                                                       New JsonSerializerSettings _
                                                                     With {
                                                                         .NullValueHandling = NullValueHandling.Ignore})
            strJson = strJson.Insert(Len(strJson) - 1, strCustomFields)
            Return strJson
        End Function

        ''' <summary>
        ''' Used only to read the "fieldValues" array out of a contact's JSON during
        ''' deserialization.
        ''' </summary>
        Private Class CustomFieldsWrapper
            Public Property fieldValues As List(Of CustomField)
        End Class

        ''' <summary>
        ''' Lower-case property names match the remote JSON keys directly, so no mapping resolver is
        ''' needed.
        ''' </summary>
        Private Class CustomField
            Public Property id As String
            Public Property value As String
            Public Property type As String

            Public Sub New(Optional ByVal strId As String = Nothing, Optional ByVal strValue As String = Nothing,
                           Optional ByVal strType As String = Nothing)
                id = strId
                value = strValue
                type = strType
            End Sub
        End Class

        ''' <summary>
        ''' Deserializes any type with the mapping resolver. For clNewsletterContact itself, a
        ''' second pass reads "fieldValues" into CustomFields, keyed by field id with the field
        ''' value as value.
        ''' </summary>
        Public Overrides Function GetObjectFromJson(Of T)(strJson As String) As T
            Dim oSettings As New JsonSerializerSettings With {.ContractResolver = New clNewsletterContact.DeserializationMappingResolver(dictJsonMapping)}
            Dim oContact As T = JsonConvert.DeserializeObject(Of T)(strJson, oSettings)
            ' An exact type check: derived contact types do not get their custom fields filled
            ' here.
            If GetType(T) Is GetType(clNewsletterContact) Then
                Dim oContactInternal As clNewsletterContact = TryCast(CObj(oContact), clNewsletterContact)
                Dim jsonCustomFields As List(Of CustomField) = JsonConvert.DeserializeObject(Of CustomFieldsWrapper)(strJson, New JsonSerializerSettings With {.ContractResolver = New clNewsletterContact.DeserializationMappingResolver(dictJsonMapping)}).fieldValues
                oContactInternal.CustomFields = jsonCustomFields.ToDictionary(Function(p) p.id, Function(p) p.value)
            End If
            Return oContact
        End Function

    End Class
End Namespace
