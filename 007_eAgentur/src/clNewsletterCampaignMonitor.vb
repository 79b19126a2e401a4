' Adapts the newsletter base class to a Campaign Monitor REST client. Contact operations turn
' clNewsletterContact objects into UTF-8 JSON bytes through GetJsonFromContact and pass them to
' moClient. Client replies are serialized back to JSON and read through GetObjectFromJson. Both
' directions use the nested CampaignMonitorContactJsonConverter with dictJsonMapping, which
' renames Email to EmailAddress. Each call addresses a list by ID, resolved from a list name
' through GetListIDForListName, which caches lookups. Init must run first, since it picks the
' default list and creates moClient.
Imports eAgentur.Helpers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports mimevel.interfaces
Imports mimevel.eric.frameworkextensions

Public Class clNewsletterCampaignMonitor
    Inherits clNewsletterBase

    ''' <summary>
    ''' Name, not ID, of the list that contact calls use; Init sets it from the "defaultList"
    ''' setting or the first subscriber list, and it is turned into an ID on each use.
    ''' </summary>
    Private mstrBaselistId As String
    Private moClient As mimevel.apiclient.campaignmonitor.CampaignMonitorClient
    ''' <summary>
    ''' Per-instance cache from list name to list ID, filled lazily by GetListIDForListName; a name
    ''' with no match is cached as an empty ID, so the client is not asked about it again.
    ''' </summary>
    Private dictListMapping As New Dictionary(Of String, String)
    Private mstrApiEnding As String = ".json"

    ''' <summary>
    ''' Member-name to JSON-name map handed to both the serializer and the deserializer; both
    ''' constructors set it so that Email travels as EmailAddress.
    ''' </summary>
    Protected Overrides Property dictJsonMapping As Dictionary(Of String, String)

    Public Sub New(oDatablock As clDataBlock, oSettings As clSettings.clWebSetting)
        MyBase.New(oDatablock, oSettings)
        dictJsonMapping = New Dictionary(Of String, String) From {{"Email", "EmailAddress"}}
    End Sub

    Public Sub New(oDataBlock As clDataBlock, strCustomer As String)
        MyBase.New(oDataBlock, strCustomer)
        dictJsonMapping = New Dictionary(Of String, String) From {{"Email", "EmailAddress"}}
    End Sub

    Public Overrides Function GetContact(strId As String) As clNewsletterContact
        ' The client's reply is serialized to JSON and read back through the converter, which is
        ' how it becomes a clNewsletterContact; an exception from the client call itself is
        ' outside the Try and reaches the caller.
        Dim strJson As String = JsonConvert.SerializeObject(moClient.GetSubscriber(GetListIDForListName(mstrBaselistId), strId), Formatting.Indented)
        Try
            Return GetObjectFromJson(Of clNewsletterContact)(strJson)
        Catch ex As Exception
            mdLogger.LogException($"{ProviderType} Get Contact", ex)
            ' Only a failed conversion lands here, and the caller then gets Nothing instead of an
            ' exception.
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetContactByEmail(strEmailAddress As String) As clNewsletterContact
        ' The converter sets Id to the email address when reading, so the subscriber ID and the
        ' email are the same value here.
        Return GetContact(strEmailAddress)
    End Function

    Public Overrides Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) As IEnumerable(Of clNewsletterContact)
        ' Page and count go straight to the client; a conversion failure yields an empty list
        ' rather than Nothing.
        Dim strJson As String = JsonConvert.SerializeObject(moClient.GetActiveSubscribers(GetListIDForListName(mstrBaselistId), nPage, nCount))
        Try
            Return GetObjectFromJson(Of clContactResultsWrapper)(strJson).Results
        Catch ex As Exception
            mdLogger.LogException($"{ProviderType} Get Contacts", ex)
            Return New List(Of clNewsletterContact)
        End Try
    End Function

    Public Overrides Function AddContact(oNewsletterContact As clNewsletterContact) As String
        Dim strData As String = GetJsonFromContact(oNewsletterContact)
        Dim oData As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)
        Dim oRelation As clInterfaceRelation = Nothing
        ' The relation links the local record behind the contact to this client; it is only
        ' created when the contact was built from an address.
        If oNewsletterContact.GetIdentifier IsNot Nothing Then
            oRelation = clInterfaceRelation.SetRelation(DataBlock, oNewsletterContact.GetIdentifier(), moClient, Nothing)
        End If
        Dim strResult As String = moClient.AddSubscriber(oRelation, GetListIDForListName(mstrBaselistId), oData)
        mdTracer.Trace($"{ProviderType}.AddContact", strResult, "")
        ' The reply is a JSON string literal, so its surrounding quotes are trimmed before it is
        ' stored, e.g. "123" with quotes becomes 123; the saved relation is what DeleteContact
        ' later finds by this external ID.
        oRelation.ExtID = mdTypes.MakeText(strResult.TrimEnd(ControlChars.Quote).TrimStart(ControlChars.Quote))
        oRelation.Save(DataBlock)
        Return oRelation.ExtID
    End Function

    Public Overrides Sub UpdateContact(strEmail As String, oNewsletterContact As clNewsletterContact)
        Dim strData As String = GetJsonFromContact(oNewsletterContact)
        Dim oData As Byte() = System.Text.Encoding.UTF8.GetBytes(strData)
        Dim oRelation As clInterfaceRelation = Nothing
        If oNewsletterContact.GetIdentifier IsNot Nothing Then
            ' Unlike AddContact, an existing relation is read here rather than created.
            oRelation = clInterfaceRelation.GetRelation(DataBlock, oNewsletterContact.GetIdentifier(), moClient)
        End If
        ' The subscriber is addressed by the contact's own Email, and the reply is serialized only
        ' so it can be traced.
        Dim strResult As String = JsonConvert.SerializeObject(moClient.UpdateSubscriber(oRelation, GetListIDForListName(mstrBaselistId), oNewsletterContact.Email, oData))
        mdTracer.Trace($"{ProviderType}.UpdateContact", strResult, "")
    End Sub

    Public Overrides Sub UpdateContact(oNewsletterContact As clNewsletterContact)
        UpdateContact(oNewsletterContact.Email, oNewsletterContact)
    End Sub

    Public Overrides Sub DeleteContact(strEmail As String)
        ' The relation is looked up by the external ID that AddContact stored, while the
        ' subscriber itself is addressed by email.
        moClient.DeleteSubscriber(clInterfaceRelation.GetRelationForExtId(DataBlock, strEmail, moClient, "B0"), GetListIDForListName(mstrBaselistId), strEmail)
    End Sub

    Public Overrides Sub DeleteContact(oNewsletterContact As clNewsletterContact)
        DeleteContact(oNewsletterContact.Email)
    End Sub

    ''' <summary>
    ''' Shape that GetDesubscribers reads the client reply into; the reply must carry a lstContact
    ''' member for the list to be filled.
    ''' </summary>
    Private Class DesubscriptionWrapper
        Public lstContact As List(Of clNewsletterContact)
    End Class

    Public Overrides Function GetDesubscribers(strListId As String, Optional dSince As Date = #1/1/1900#) As Dictionary(Of String, String)
        ' Only the first page of up to 1000 entries is requested, so entries beyond that are not
        ' returned.
        Dim strJson As String = JsonConvert.SerializeObject(moClient.GetDesubscribers(strListId, 1, 1000, dSince))
        ' The counter starts at -1 so the first key is "0"; keys are running indexes as text and
        ' values are email addresses, e.g. three contacts give keys 0, 1 and 2.
        Dim nCount As Integer = -1
        Return GetObjectFromJson(Of DesubscriptionWrapper)(strJson).lstContact.ToDictionary(Function(contact)
                                                                                                nCount += 1
                                                                                                Return mdTypes.MakeText(nCount)
                                                                                            End Function,
                                                                                            Function(contact) contact.Email)
    End Function

    Public Overrides Sub UpdateSubscribtion(oContact As clNewsletterContact)
        SetSubscriptions({oContact})
    End Sub

    Public Overrides Sub UpdateSubscribtions(colContacts As IEnumerable(Of clNewsletterContact))
        SetSubscriptions(colContacts)
    End Sub

    ''' <summary>
    ''' mcolSubscriberLists maps each list name to a bit position in OptIn; for every list, contacts
    ''' whose bit is not set are unsubscribed one by one and the rest are sent together in a single
    ''' import.
    ''' </summary>
    Private Sub SetSubscriptions(colContacts As IEnumerable(Of clNewsletterContact))
        For Each kpListIDToIndex As KeyValuePair(Of String, Integer) In mcolSubscriberLists
            Dim resultBody As New Newtonsoft.Json.Linq.JObject
            Dim arrSubscribers As New Newtonsoft.Json.Linq.JArray
            For Each contact In colContacts
                If mdTools.IsBitSet(contact.OptIn, kpListIDToIndex.Value) = False Then
                    ' Unsubscribing passes no relation and sends the contact's full JSON as the
                    ' body.
                    moClient.DesubscribeSubscriber(Nothing, GetListIDForListName(kpListIDToIndex.Key), System.Text.Encoding.UTF8.GetBytes(GetJsonFromContact(contact)))
                    Continue For
                End If
                ' Parsing the converter's output back into a JObject nests each contact as an
                ' object in the import array instead of as a string.
                arrSubscribers.Add(Newtonsoft.Json.Linq.JObject.Parse(GetJsonFromContact(contact)))
            Next
            ' A list with no opted-in contacts gets no import call; otherwise the body sent is
            ' {"Subscribers":[...],"Resubscribe":true}.
            If arrSubscribers.Count > 0 Then
                resultBody.Add("Subscribers", arrSubscribers)
                resultBody.Add("Resubscribe", New Newtonsoft.Json.Linq.JValue(True))
                Dim byteContent = System.Text.Encoding.UTF8.GetBytes(resultBody.ToString)
                moClient.ImportSubscribers(GetListIDForListName(kpListIDToIndex.Key), byteContent)
            End If
        Next
    End Sub

    Protected Overrides Sub Init()
        MyBase.Init()
        Me.mstrBaselistId = mdTypes.MakeText(moSettings.GetSetting("defaultList"))
        If mdTools.IsEmpty(mstrBaselistId) Then
            ' First throws on an empty collection, so without a "defaultList" setting at least one
            ' subscriber list must be configured.
            Me.mstrBaselistId = mcolSubscriberLists.Keys.First
        End If
        ' Every contact and list call goes through this client, so those calls cannot work before
        ' Init has run.
        moClient = mdRestClients.GetRestClient(Of mimevel.apiclient.campaignmonitor.CampaignMonitorClient)(moSettings)
    End Sub

    Public Overrides ReadOnly Property ProviderType As String
        Get
            Return "CampaignMonitor"
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultMonitoredFieldIDs As String()
        Get
            ' These are the field IDs carried by the Email and OptIn attributes of
            ' clNewsletterContact.
            Return {"B0822", "B0821", "B0883"}
        End Get
    End Property

    Public Overrides Function GetJsonFromContact(oNewsletterContact As clNewsletterContact) As String
        ' Every request body built in this class comes from here, so changes to the converter or
        ' dictJsonMapping alter all of them.
        Return MyBase.GetJsonFromContact(oNewsletterContact, dictJsonMapping, New CampaignMonitorContactJsonConverter, False)
    End Function

    Public Overrides Function GetObjectFromJson(Of T)(strJson As String) As T
        Return MyBase.GetObjectFromJson(Of T)(strJson, dictJsonMapping, New CampaignMonitorContactJsonConverter)
    End Function

    ''' <summary>
    ''' Handles clNewsletterContact only, as CanConvert shows; it writes the contract's properties,
    ''' then custom fields as a Key/Value array and a fixed ConsentToTrack value, and it reads back
    ''' the EmailAddress/CustomFields shape.
    ''' </summary>
    Public Class CampaignMonitorContactJsonConverter : Inherits JsonConverter
        Public Overrides Sub WriteJson(writer As JsonWriter, oValue As Object, serializer As JsonSerializer)
            If Object.ReferenceEquals(oValue, Nothing) Then
                writer.WriteNull()
                Exit Sub
            End If
            writer.WriteStartObject()
            ' The cast assumes an object contract; property names and filters come from whichever
            ' ContractResolver the serializer carries.
            Dim contract As JsonObjectContract = CType(serializer.ContractResolver.ResolveContract(oValue.GetType()), JsonObjectContract)
            For Each oProperty As JsonProperty In contract.Properties
                If oProperty.Ignored Then
                    Continue For
                End If

                If ShouldSerialize(oProperty, oValue) Then
                    Dim strPropertyName As String = oProperty.PropertyName
                    Dim oPropertyValue = oProperty.ValueProvider.GetValue(oValue)

                    ' save the property name and value
                    ' use the JSON converter for the property value if it has one
                    ' otherwise just serialize the value using default behavior
                    writer.WritePropertyName(strPropertyName)
                    If Not oProperty.Converter Is Nothing AndAlso oProperty.Converter.CanWrite Then
                        oProperty.Converter.WriteJson(writer, oPropertyValue, serializer)
                    Else
                        serializer.Serialize(writer, oPropertyValue)
                    End If
                End If
            Next
            ' Custom fields are written under "CustomField" as [{"Key":..,"Value":..}], and an
            ' empty dictionary writes no member at all.
            Dim dictCustomFields = CTypeDynamic(Of clNewsletterContact)(oValue).CustomFields
            If dictCustomFields.Count > 0 Then
                writer.WritePropertyName("CustomField")
                writer.WriteStartArray()
                For Each kp In dictCustomFields
                    writer.WriteStartObject()
                    writer.WritePropertyName("Key")
                    writer.WriteValue(kp.Key)
                    writer.WritePropertyName("Value")
                    writer.WriteValue(kp.Value)
                    writer.WriteEndObject()
                Next
                writer.WriteEndArray()
            End If

            writer.WritePropertyName("ConsentToTrack")
            ' Every written contact carries ConsentToTrack set to Unchanged, whatever its
            ' properties hold.
            writer.WriteValue("Unchanged")
            writer.WriteEndObject()
        End Sub

        Private Shared Function ShouldSerialize(oProperty As JsonProperty, oInstance As Object) As Boolean
            ' A property without a ShouldSerialize predicate is always written.
            Return oProperty.ShouldSerialize Is Nothing _
                    OrElse oProperty.ShouldSerialize(oInstance)
        End Function

        Public Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType = GetType(clNewsletterContact)
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim jsonObject As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Load(reader)
            ' EmailAddress and CustomFields must both be present, since a missing key makes the
            ' indexer return Nothing and the ToString or ToArray call fail.
            Dim contact As New clNewsletterContact(jsonObject.Item("EmailAddress").ToString)
            contact.CustomFields = New Dictionary(Of String, String)
            Dim fields = jsonObject.Item("CustomFields").ToArray
            ' Keys must be unique; a repeated Key makes ToDictionary throw.
            contact.CustomFields = fields.ToDictionary(Function(field) DirectCast(field, Newtonsoft.Json.Linq.JObject).Item("Key").ToString,
                                                       Function(field) DirectCast(field, Newtonsoft.Json.Linq.JObject).Item("Value").ToString)
            ' Removed before Populate so the serializer does not try to map the Key/Value array
            ' onto the CustomFields dictionary.
            jsonObject.Remove("CustomFields")

            serializer.Populate(jsonObject.CreateReader, contact)
            ' Set after Populate, so the email wins over any Id present in the JSON.
            contact.Id = contact.Email
            Return contact
        End Function
    End Class

    ''' <summary>
    ''' Shape that GetContacts reads the client reply into; the contacts are taken from its Results
    ''' member.
    ''' </summary>
    Public Class clContactResultsWrapper
        Public Results As List(Of clNewsletterContact)

    End Class

    Private Function GetListIDForName(strListName As String) As String
        ' Each lookup queries the client's lists afresh and compares names exactly, case included;
        ' GetListIDForListName caches the outcome.
        For Each list In moClient.GetClientLists()
            If mdTypes.MakeText(list.Name).Equals(strListName) Then
                Return list.ListID
            End If
        Next
        Return ""
    End Function

    Public Function GetListIDForListName(strListName As String) As String
        If dictListMapping.ContainsKey(strListName) Then
            Return dictListMapping(strListName)
        Else
            ' The recursive call finds the entry just added and returns it, so it recurses only
            ' once.
            dictListMapping.Add(strListName, GetListIDForName(strListName))
            Return GetListIDForListName(strListName)
        End If
    End Function
End Class
