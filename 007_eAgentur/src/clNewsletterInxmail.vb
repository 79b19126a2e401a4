' Connects the newsletter base class to the Inxmail REST API, so contacts can be read, created,
' patched, deleted and their list subscriptions kept in step. Init must run first: it builds the
' API base URL, the Basic authorization value and the default list id that every request method
' relies on. Contacts go out through GetJsonFromContact and come back through GetObjectFromJson,
' both of which use dictJsonMapping and InxmailContactJsonConverter. The converter moves custom
' fields into and out of the nested "attributes" object. SetSubscriptions compares each contact's
' OptIn bits against every entry in mcolSubscriberLists, then unsubscribes contacts one by one or
' resubscribes them in bulk through a CSV import.
Imports System.Net
Imports System.Text
Imports System.ComponentModel
Imports eAgentur.clDataCache
Imports eAgentur.clWeb2Print
Imports eAgentur.clSettings
Imports mimevel.common.Exceptions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports iTextSharp.xmp.impl.xpath

Public Class clNewsletterInxmail
    Inherits clNewsletterBase

    ''' <summary>
    ''' Base URL ending in "/rest/v1", set in Init; every request path is appended to it.
    ''' </summary>
    Private mstrRestApiUrl As String
    ''' <summary>
    ''' List id sent with each new contact in AddContact; Init falls back to the first subscriber
    ''' list when no "defaultList" setting exists.
    ''' </summary>
    Private mstrBaselistId As String
    ''' <summary>
    ''' Complete Authorization header value ("Basic " plus base64 of user:password), passed
    ''' unchanged to every SendAuthorizedRequest call.
    ''' </summary>
    Protected mstrToken As String

    Protected Overrides Property dictJsonMapping As Dictionary(Of String, String)

    ''' <summary>
    ''' Shape of the unsubscription events response; only the embedded event list is read, in
    ''' GetDesubscribers.
    ''' </summary>
    Private Class DesubscriptionWrapper
        Public _embedded As DesubscriptionWrapperEmbedded
    End Class

    Private Class DesubscriptionWrapperEmbedded
        <JsonProperty("inx:unsubscription-events")>
        Public embeddedEvents As List(Of DesubscriptionWrapperEmbeddedDesubscriber)
    End Class

    Private Class DesubscriptionWrapperEmbeddedDesubscriber
        Public emailAddress As String
        ''' <summary>
        ''' Nullable because an event can come without a recipient id; GetDesubscribers then makes
        ''' up a key.
        ''' </summary>
        Public recipientId As Integer?
        Public type As String
    End Class

    ''' <summary>
    ''' Shape of a recipient collection response, used by GetContactByEmail and GetContacts.
    ''' </summary>
    Public Class clNewsletterContactsWrapper
        Public _embedded As clEmbeddedList

        Public Class clEmbeddedList
            <JsonProperty("inx:recipients")>
            Public recipients As List(Of clNewsletterContact)
        End Class
    End Class

    Public Sub New(oDatablock As clDataBlock, oSettings As clWebSetting)
        MyBase.New(oDatablock, oSettings)

        ' Maps contact property names to the API's JSON keys; the base serialization helpers
        ' receive it together with the converter.
        dictJsonMapping = New Dictionary(Of String, String) From {
            {NameOf(clNewsletterContact.Id), "id"},
            {NameOf(clNewsletterContact.Email), "email"}
        }
    End Sub

    Public Sub New(oDataBlock As clDataBlock, strCustomer As String)
        MyBase.New(oDataBlock, strCustomer)

        dictJsonMapping = New Dictionary(Of String, String) From {
            {NameOf(clNewsletterContact.Id), "id"},
            {NameOf(clNewsletterContact.Email), "email"}
        }
    End Sub

    Public Overrides ReadOnly Property ProviderType As String
        Get
            Return "Inxmail"
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultMonitoredFieldIDs As String()
        Get
            Return {"B0822", "B0821", "B0804", "B0805", "B0883"}
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the body cannot be deserialized (the failure is logged), but errors
    ''' raised by the request itself are not caught here and reach the caller.
    ''' </summary>
    Public Overrides Function GetContact(strId As String) As clNewsletterContact
        Dim strResponse As String = clInetTransfer.ReadResponse(
            SendAuthorizedRequest($"{mstrRestApiUrl}/recipients/{strId}?allAttributes=true", mstrToken, "GET", Nothing, "application/json"))

        Try
            Return GetObjectFromJson(Of clNewsletterContact)(strResponse)
        Catch ex As Exception
            LogException($"{ProviderType} Get Contact", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Matching recipients are returned as a list, and only the first is used; Nothing means no
    ''' match or a deserialization failure.
    ''' </summary>
    Public Overrides Function GetContactByEmail(strEmailAddress As String) As clNewsletterContact
        Dim strResponse As String = clInetTransfer.ReadResponse(
            SendAuthorizedRequest($"{mstrRestApiUrl}/recipients?email={UrlEncode(strEmailAddress)}", mstrToken, "GET", Nothing, "application/json"))

        Try
            Dim oContactsWrapper As clNewsletterContactsWrapper = GetObjectFromJson(Of clNewsletterContactsWrapper)(strResponse)
            If oContactsWrapper IsNot Nothing AndAlso oContactsWrapper._embedded IsNot Nothing Then
                Dim lstRecipients As List(Of clNewsletterContact) = oContactsWrapper._embedded.recipients
                If lstRecipients IsNot Nothing AndAlso lstRecipients.Count > 0 Then
                    Return lstRecipients.First()
                End If
            End If
        Catch ex As Exception
            LogException($"{ProviderType} Get Contact", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The offset is passed as afterId and computed from the page number: with nCount=100 and
    ''' nPage=3 it is (3-1)*100 = 200. A missing _embedded raises inside the Try, so the caller gets
    ''' an empty list instead of an exception.
    ''' </summary>
    Public Overrides Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) As IEnumerable(Of clNewsletterContact)
        Dim strResponse As String = clInetTransfer.ReadResponse(
            SendAuthorizedRequest($"{mstrRestApiUrl}/recipients?pageSize={nCount}&afterId={(nPage - 1) * nCount}", mstrToken, "GET", Nothing, "application/json"))

        Try
            Return GetObjectFromJson(Of clNewsletterContactsWrapper)(strResponse)._embedded.recipients
        Catch ex As Exception
            LogException($"{ProviderType} Get Contacts", ex)
            Return New List(Of clNewsletterContact)
        End Try
    End Function

    Public Overrides Function AddContact(oNewsletterContact As clNewsletterContact) As String
        ' The contact is parsed back into a JObject so listId can be added next to the mapped
        ' fields.
        Dim jsonContact As JObject = JObject.Parse(GetJsonFromContact(oNewsletterContact))

        ' Checked before any request is sent, because a subscription event needs a target list.
        If IsEmpty(mstrBaselistId) Then
            Throw New MimevelException(_TF("Keine Basisliste für {0} definiert.", ProviderType))
        End If
        jsonContact.Add("listId", mstrBaselistId)

        Dim data As Byte() = Encoding.UTF8.GetBytes(jsonContact.ToString())

        Using oResponse As HttpWebResponse = SendAuthorizedRequest($"{mstrRestApiUrl}/events/subscriptions", mstrToken, "POST", data, "application/hal+json")
            Dim strResponse As String = clInetTransfer.ReadResponse(oResponse)
            Trace($"{ProviderType}.AddContact", strResponse, "")

            ' The new recipient id is read from the response's "/id" path.
            Dim strID As String = MakeText(clJSON.ParseJSON(strResponse).getObject("/id"))

            ' When the response carries no id, the recipient is looked up by email. That lookup
            ' can return Nothing, and then .Id raises.
            If IsEmpty(strID) Then
                strID = GetContactByEmail(oNewsletterContact.Email).Id
            End If

            Return strID
        End Using
    End Function

    Public Overrides Sub UpdateContact(strId As String, oNewsletterContact As clNewsletterContact)
        Dim strParams As String = GetJsonFromContact(oNewsletterContact)
        Dim data As Byte() = Encoding.UTF8.GetBytes(strParams)

        ' A merge-patch body changes only the fields present in the JSON, so fields left out are
        ' kept on the server.
        Using oResponse As HttpWebResponse = SendAuthorizedRequest($"{mstrRestApiUrl}/recipients/{strId}", mstrToken, "PATCH", data, "application/merge-patch+json")
            Dim strResponse As String = clInetTransfer.ReadResponse(oResponse)
            Trace($"{ProviderType}.UpdateContact", strResponse, "")
        End Using
    End Sub

    Public Overrides Sub UpdateContact(oNewsletterContact As clNewsletterContact)
        UpdateContact(oNewsletterContact.Id, oNewsletterContact)
    End Sub

    Public Overrides Sub DeleteContact(strId As String)
        ' The response is closed right away because its body is not needed.
        SendAuthorizedRequest($"{mstrRestApiUrl}/recipients/{strId}", mstrToken, "DELETE", Nothing, "application/json").Close()
    End Sub

    Public Overrides Sub DeleteContact(oNewsletterContact As clNewsletterContact)
        DeleteContact(oNewsletterContact.Id)
    End Sub

    ''' <summary>
    ''' Returns recipient id to email address for unsubscriptions on strListId since dSince, sent as
    ''' UTC in ISO form with a trailing Z; the default date requests the full history.
    ''' </summary>
    Public Overrides Function GetDesubscribers(strListId As String, Optional dSince As Date = #1/1/1900#) As Dictionary(Of String, String)
        Dim strResponse As String = clInetTransfer.ReadResponse(
            SendAuthorizedRequest(
            $"{mstrRestApiUrl}/events/unsubscriptions?listId={strListId}&startDate={dSince.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")}",
            mstrToken, "GET", Nothing, "application/json"))

        Dim oDesubscribers As DesubscriptionWrapper = GetObjectFromJson(Of DesubscriptionWrapper)(strResponse)
        Dim dictRecipients As New Dictionary(Of String, String)

        If oDesubscribers._embedded IsNot Nothing Then
            ' Events without a recipient id get synthetic keys counting down from
            ' Integer.MaxValue, so they do not overwrite one another. Example: events (7,a),
            ' (7,b), (none,c), (none,d) give {"7":a, "2147483647":c, "2147483646":d}.
            Dim nGenerateId As Integer = Integer.MaxValue
            For Each de As DesubscriptionWrapperEmbeddedDesubscriber In oDesubscribers._embedded.embeddedEvents
                If de.recipientId.HasValue Then
                    ' When a recipient id repeats, only its first email is kept, because Add would
                    ' raise on a duplicate key.
                    If Not dictRecipients.ContainsKey(de.recipientId.Value.ToString()) Then
                        dictRecipients.Add(de.recipientId.ToString(), de.emailAddress)
                    End If
                Else
                    dictRecipients.Add(nGenerateId.ToString(), de.emailAddress)
                    nGenerateId -= 1
                End If
            Next
        End If

        Return dictRecipients
    End Function

    Public Overrides Sub UpdateSubscribtion(oContact As clNewsletterContact)
        SetSubscriptions({oContact})
    End Sub

    Public Overrides Sub UpdateSubscribtions(colContacts As IEnumerable(Of clNewsletterContact))
        SetSubscriptions(colContacts)
    End Sub

    ''' <summary>
    ''' Runs once per subscriber list. The list key is the Inxmail list id and the value is the
    ''' OptIn bit tested with IsBitSet.
    ''' </summary>
    Private Sub SetSubscriptions(colContacts As IEnumerable(Of clNewsletterContact))
        For Each kvp As KeyValuePair(Of String, Integer) In mcolSubscriberLists
            ' Rebuilt for each list so it holds only the emails to resubscribe to that list.
            Dim dt As New DataTable
            dt.Columns.Add("email")
            For Each oSubscription As clNewsletterContact In colContacts
                ' A contact whose bit for this list is not set is posted as an unsubscription
                ' event, one request per contact.
                If Not IsBitSet(oSubscription.OptIn, kvp.Value) Then
                    'Abmelden
                    Dim data As Byte() = Encoding.UTF8.GetBytes(GetJsonFromContact(oSubscription))
                    SendAuthorizedRequest($"{mstrRestApiUrl}/events/unsubscriptions", mstrToken, "POST", data, "application/hal+json;charset=UTF-8")
                Else
                    dt.Rows.Add(oSubscription.Email)
                End If
            Next
            ' Subscribed contacts for the list are sent in one CSV import with resubscribe=true. A
            ' failure is logged and the loop goes on with the next list.
            If dt.Rows.Count > 0 Then
                'allelle Kontakte wieder anmelden für Liste
                Try
                    ' The CSV is semicolon-separated UTF-8 with a single "email" column.
                    Dim strCSV As String = New clCSVImport() With {
                        .Encoding = Encoding.UTF8,
                        .Delimiter = ";",
                        .Quote = """",
                        .DecimalPoint = "."
                    }.GetCsvFromRecordset(dt)

                    clInetTransfer.ReadResponse(SendAuthorizedRequest($"{mstrRestApiUrl}/imports/recipients?resubscribe=true&listId={kvp.Key}", mstrToken, "POST", Encoding.UTF8.GetBytes(strCSV), "multipart/form-data"))
                Catch ex As Exception
                    LogException(_TF("{0} Export Subscriberts", ProviderType), ex)
                End Try
            End If
        Next
    End Sub


    ''' <summary>
    ''' The base Init runs first because mcolSubscriberLists and moSettings are read afterwards.
    ''' </summary>
    Protected Overrides Sub Init()
        MyBase.Init()

        Dim strUser As String = MakeText(moSettings.GetSetting("username"))
        Dim strPassword As String = MakeText(moSettings.GetSetting("password"))
        Dim strSite As String = MakeText(moSettings.GetSetting("siteName"))
        mstrBaselistId = MakeText(moSettings.GetSetting("defaultList"))

        If IsEmpty(mstrBaselistId) Then
            ' First() raises when no subscriber lists are configured, so either "defaultList" or
            ' at least one list is required.
            mstrBaselistId = mcolSubscriberLists.Keys.First()
        End If

        mstrToken = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes($"{strUser}:{strPassword}"))

        ' The Inxmail site name becomes a segment of the API path.
        mstrRestApiUrl = $"https://api.inxmail.com/{strSite}/rest/v1"
    End Sub

    ''' <summary>
    ''' Returns the raw JSON of all lists, without deserializing it.
    ''' </summary>
    Public Function GetListsJson() As String
        Dim strResponse As String = clInetTransfer.ReadResponse(
            SendAuthorizedRequest($"{mstrRestApiUrl}/lists", mstrToken, "GET", Nothing, "application/json"))
        Return strResponse
    End Function

    ''' <summary>
    ''' Returns the raw JSON of the attribute definitions, without deserializing it.
    ''' </summary>
    Public Function GetAttributesJson() As String
        Dim strResponse As String = clInetTransfer.ReadResponse(
            SendAuthorizedRequest($"{mstrRestApiUrl}/attributes", mstrToken, "GET", Nothing, "application/json"))
        Return strResponse
    End Function

    Public Overrides Function GetJsonFromContact(oNewsletterContact As clNewsletterContact) As String
        ' The trailing False is passed through to the base helper unchanged.
        Return MyBase.GetJsonFromContact(oNewsletterContact, dictJsonMapping, New InxmailContactJsonConverter, False)
    End Function

    Public Overrides Function GetObjectFromJson(Of T)(strJson As String) As T
        Return MyBase.GetObjectFromJson(Of T)(strJson, dictJsonMapping, New InxmailContactJsonConverter)
    End Function

    ''' <summary>
    ''' Writes a clNewsletterContact as its normal serialized properties plus a nested "attributes"
    ''' object for CustomFields, and reads that shape back.
    ''' </summary>
    Public Class InxmailContactJsonConverter : Inherits JsonConverter

        Public Overrides Sub WriteJson(writer As JsonWriter, oValue As Object, serializer As JsonSerializer)
            If oValue Is Nothing Then
                writer.WriteNull()
            Else
                writer.WriteStartObject()

                Dim oContractResolver = serializer.ContractResolver
                ' The contract from the serializer's resolver is used, so property renaming and
                ' ignore rules still apply although this converter does the writing.
                Dim oContract = CType(oContractResolver.ResolveContract(oValue.GetType()), JsonObjectContract)

                For Each oProperty In oContract.Properties
                    If oProperty.Ignored OrElse Not ShouldSerialize(oProperty, oValue) Then
                        Continue For
                    End If

                    Dim strPropertyName As String = oProperty.PropertyName
                    Dim oPropertyValue As Object = oProperty.ValueProvider.GetValue(oValue)

                    writer.WritePropertyName(strPropertyName)
                    ' A property-level converter takes precedence; otherwise the value goes
                    ' through the serializer normally.
                    If oProperty.Converter IsNot Nothing AndAlso oProperty.Converter.CanWrite Then
                        oProperty.Converter.WriteJson(writer, oPropertyValue, serializer)
                    Else
                        serializer.Serialize(writer, oPropertyValue)
                    End If

                Next

                'Attributes
                Dim dictAttributes As Dictionary(Of String, String) = CTypeDynamic(Of clNewsletterContact)(oValue).CustomFields
                ' The "attributes" key is written only when at least one custom field exists.
                If dictAttributes.Count > 0 Then
                    writer.WritePropertyName("attributes")
                    writer.WriteStartObject()
                    For Each kvp As KeyValuePair(Of String, String) In dictAttributes
                        writer.WritePropertyName(kvp.Key)
                        writer.WriteValue(kvp.Value)
                    Next
                    writer.WriteEndObject()
                End If

                writer.WriteEndObject()
            End If
        End Sub

        Private Shared Function ShouldSerialize(oProperty As JsonProperty, oInstance As Object) As Boolean
            ' Properties without a ShouldSerialize predicate are always written.
            Return oProperty.ShouldSerialize Is Nothing OrElse oProperty.ShouldSerialize.Invoke(oInstance)
        End Function

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType Is GetType(clNewsletterContact)
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim jsonObject As JObject = JObject.Load(reader)

            ' An "email" field is required, because the contact is built from it.
            Dim oNewsletterContact As New clNewsletterContact(jsonObject("email").ToString)
            oNewsletterContact.CustomFields = New Dictionary(Of String, String)
            If jsonObject("attributes") IsNot Nothing Then
                ' Example: {"email":"x","attributes":{"a":"1"}} gives CustomFields {a:"1"}. Each
                ' value is converted with ToString, so non-string values become text.
                oNewsletterContact.CustomFields = CType(jsonObject("attributes"), JObject).Properties.ToDictionary(Function([field]) [field].Name, Function([field]) [field].Value.ToString)
                ' Removed before Populate so the nested object is not mapped onto the contact a
                ' second time.
                jsonObject.Remove("attributes")
            End If

            ' Populate fills the remaining fields into the contact created above, so the email and
            ' CustomFields set from the JSON are kept.
            serializer.Populate(jsonObject.CreateReader, oNewsletterContact)

            Return oNewsletterContact
        End Function

    End Class

End Class
