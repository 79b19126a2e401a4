' Connects the newsletter base class to the Rapidmail REST client. Reads fetch recipients from the
' client, serialize the response to JSON and map it back into clNewsletterContact through
' dictJsonMapping and the nested converter. Writes go the other way: a contact becomes JSON bytes
' before a create or update call. AddContact needs Init to have run first, because it puts the
' default list id into each new recipient. Subscriptions are synchronised once for each entry of
' mcolSubscriberLists: contacts whose opt-in bit for that list is clear are deleted, and the
' others are uploaded together as a Base64 CSV import. Interface relations link local identifiers
' to the external recipient id.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Public Class clNewsletterRapidmail
    Inherits clNewsletterBase
    ''' <summary>
    ''' Recipient list id read from the "defaultList" setting in Init. It stays Nothing until Init
    ''' runs, and AddContact writes it into the request as recipientlist_id.
    ''' </summary>
    Private mstrDefaultList As String

    ''' <summary>
    ''' REST client obtained from mdRestClients in both constructors. All reads, writes, deletes and
    ''' imports in this class go through it.
    ''' </summary>
    Private oClient As mimevel.apiclient.rapidmail.RapidMailClient

    Public Overrides ReadOnly Property ProviderType As String
        Get
            Return "Rapidmail"
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultMonitoredFieldIDs As String()
        Get
            Return {"B0822", "B0821", "B0804", "B0805", "B0809", "B0883"}
        End Get
    End Property

    Public Sub New(oDatablock As clDataBlock, oSettings As clSettings.clWebSetting)
        MyBase.New(oDatablock, oSettings)
        oClient = mdRestClients.GetRestClient(Of mimevel.apiclient.rapidmail.RapidMailClient)(oSettings)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, strCustomer As String)
        MyBase.New(oDataBlock, strCustomer)
        ' Only the customer name is passed here, so the client is built from moSettings, which
        ' must already have been filled by the base constructor.
        oClient = mdRestClients.GetRestClient(Of mimevel.apiclient.rapidmail.RapidMailClient)(moSettings)
    End Sub

    Public Overrides Function GetContact(strId As String) As clNewsletterContact
        ' The client response is round-tripped through indented JSON so that the provider mapping
        ' and converter can turn it into a contact. This serialization sits outside the Try, so
        ' client errors propagate, while mapping errors are logged and give Nothing.
        Dim strJopm = Json.JsonConvert.SerializeObject(oClient.GetRecipientById(Nothing, strId), Json.Formatting.Indented)
        Try
            Return GetObjectFromJson(Of clNewsletterContact)(strJopm)
        Catch ex As Exception
            mdLogger.LogException($"{ProviderType} Get Conctact", ex)
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetContactByEmail(strEmailAddress As String) As clNewsletterContact
        ' Same round-trip as GetContact, but the recipient is looked up by e-mail address.
        Dim strJopm = Json.JsonConvert.SerializeObject(oClient.GetRecipientByEMail(strEmailAddress), Json.Formatting.Indented)
        Try
            Return GetObjectFromJson(Of clNewsletterContact)(strJopm)
        Catch ex As Exception
            mdLogger.LogException($"{ProviderType} Get Conctact", ex)
            Return Nothing
        End Try
    End Function

    Public Overrides Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) As IEnumerable(Of clNewsletterContact)
        Try
            Dim strJson = Json.JsonConvert.SerializeObject(oClient.GetRecipients(nCount, nPage), Json.Formatting.Indented)
            ' Recipients sit under _embedded.recipients in the response, which the wrapper class
            ' mirrors. Any failure, including a response without _embedded, is logged and yields
            ' an empty list instead of an exception.
            Return GetObjectFromJson(Of clNewsletterContactWrapper)(strJson)._embedded.recipients

        Catch ex As Exception
            mdLogger.LogException($"{ProviderType} Get Contacts", ex)
            Return New List(Of clNewsletterContact)

        End Try
    End Function

    Public Overrides Function AddContact(oNewsletterContact As clNewsletterContact) As String
        Dim strJson = GetJsonFromContact(oNewsletterContact)

        ' Right drops the opening brace of the contact JSON so that the list id, an activation
        ' timestamp and the active status can be placed in front as the first members. For
        ' example, {"email":"a@b"} becomes {"recipientlist_id":"…", "activated":"…", "status":
        ' "active", "email":"a@b"}. This depends on the serialized contact starting with a single
        ' brace.
        strJson = "{""recipientlist_id"":""" & mstrDefaultList & """, ""activated"":""" & DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss") & """, ""status"": ""active"", " & Right(strJson, Len(strJson) - 1)

        Dim byJson = System.Text.Encoding.UTF8.GetBytes(strJson)

        Dim oInterfaceRelation As clInterfaceRelation = Nothing
        ' A relation is only created when the contact carries a local identifier. It is set up
        ' before the create call and completed once the response supplies the external id.
        If oNewsletterContact.GetIdentifier IsNot Nothing Then
            oInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, oNewsletterContact.GetIdentifier, oClient, Nothing)
        End If

        Dim strJsonResult = Json.JsonConvert.SerializeObject(oClient.CreateRecipient(Nothing, byJson), Json.Formatting.Indented)
        mdTracer.Trace($"{ProviderType}.AddContact", strJsonResult, "")
        ' The new recipient id is read from the "/id" path of the serialized response and is
        ' returned even when no relation exists.
        Dim strResponseId As String = mdTypes.MakeText(clJSON.ParseJSON(strJsonResult).getObject("/id"))

        ' Stores the external id and the submission time on the relation and saves it, which links
        ' the local record to the created recipient.
        If oInterfaceRelation IsNot Nothing Then
            oInterfaceRelation.ExtID = strResponseId
            oInterfaceRelation.Submitted = DateTime.Now

            oInterfaceRelation.Save(DataBlock)
        End If

        Return strResponseId
    End Function

    Public Overrides Sub UpdateContact(strId As String, oNewsletterContact As clNewsletterContact)
        Dim strJson = GetJsonFromContact(oNewsletterContact)

        Dim byJson = System.Text.Encoding.UTF8.GetBytes(strJson)

        Dim oInterfaceRelation As clInterfaceRelation = Nothing
        If oNewsletterContact.GetIdentifier IsNot Nothing Then
            ' Looks up the existing relation rather than creating one. It stays Nothing for
            ' contacts without an identifier and is passed to UpdateRecipient unchanged.
            oInterfaceRelation = clInterfaceRelation.GetRelation(DataBlock, oNewsletterContact.GetIdentifier, oClient)
        End If

        ' Unlike AddContact, no list id or status is put in front, so only the mapped properties
        ' and custom fields are sent.
        Dim strJsonRsult = Json.JsonConvert.SerializeObject(oClient.UpdateRecipient(oInterfaceRelation, strId, byJson), Json.Formatting.Indented)

        mdTracer.Trace($"{ProviderType}.UpdateContact", strJsonRsult, "")
    End Sub

    Public Overrides Sub UpdateContact(oNewsletterContact As clNewsletterContact)
        ' Uses the contact's own Id as the recipient id.
        UpdateContact(oNewsletterContact.Id, oNewsletterContact)
    End Sub

    Public Overrides Sub DeleteContact(strId As String)
        ' The relation is resolved from the external id so that the client receives it together
        ' with the id being deleted.
        oClient.DeleteRecipient(
            clInterfaceRelation.GetRelationForExtId(DataBlock, strId, oClient, "B0"),
            strId)

    End Sub

    Public Overrides Sub DeleteContact(oNewsletterContact As clNewsletterContact)
        DeleteContact(oNewsletterContact.Id)
    End Sub

    Public Overrides Function GetDesubscribers(strListId As String, Optional dSince As Date = #1/1/1900#) As Dictionary(Of String, String)
        Dim dictResult = New Dictionary(Of String, String)

        Try
            Dim lstDescubscripers As New List(Of clNewsletterContact)
            ' Returns only the e-mail addresses of the recipients the client reports for the list,
            ' keyed by a running number written as text and starting at "1". For example, two
            ' recipients give {"1": first address, "2": second address}. A failure is logged and
            ' the dictionary collected so far is returned.
            Dim strJson As String = Json.JsonConvert.SerializeObject(oClient.GetDescubscribers(strListId))
            lstDescubscripers.AddRange(GetObjectFromJson(Of clNewsletterContactWrapper)(strJson)._embedded.recipients)
            Dim emailList = lstDescubscripers.Select(Function(contact) contact.Email)
            Dim idx = 0
            For Each strEmail In emailList
                idx += 1
                dictResult.Add(mdTypes.MakeText(idx), strEmail)
            Next
        Catch ex As Exception
            mdLogger.LogException($"{ProviderType} Import Desubscribers", ex)
        End Try

        Return dictResult
    End Function

    ''' <summary>
    ''' Sets new subscribtions de duplicating when updated
    ''' </summary>
    Public Overrides Sub UpdateSubscribtion(oContact As clNewsletterContact)
        SetSubscriptions({oContact})
    End Sub

    ''' <summary>
    ''' sets new subscribtions de duplicating when updated
    ''' </summary>
    Public Overrides Sub UpdateSubscribtions(colContacts As IEnumerable(Of clNewsletterContact))
        SetSubscriptions(colContacts)
    End Sub

    ''' <summary>
    ''' sets or resets subscribers
    ''' </summary>
    Private Sub SetSubscriptions(colContacts As IEnumerable(Of clNewsletterContact))
        ' Each entry pairs a Rapidmail list id (Key, sent as recipientlist_id) with the bit tested
        ' in a contact's OptIn (Value). Every list gets its own pass over all contacts.
        For Each kvp In mcolSubscriberLists
            Dim dtSubscribers As New DataTable
            dtSubscribers.Columns.Add("email")

            For Each oNewsletter In colContacts
                ' A contact without the bit is looked up by e-mail and the first match is deleted.
                ' This lookup and delete run outside any Try, so a failure here ends the whole
                ' call.
                If Not mdTools.IsBitSet(oNewsletter.OptIn, kvp.Value) Then
                    Dim strJson As String = Json.JsonConvert.SerializeObject(oClient.GetRecipientByEMail(oNewsletter.Email))
                    Dim lstDescubscripers = GetObjectFromJson(Of clNewsletterContactWrapper)(strJson)._embedded.recipients
                    If lstDescubscripers.Count > 0 Then
                        oClient.DeleteRecipient(Nothing, lstDescubscripers.First.Id)
                    End If
                Else
                    ' Opted-in contacts are collected so that each list needs one import request
                    ' rather than one request per contact.
                    dtSubscribers.Rows.Add(oNewsletter.Email)
                End If
            Next

            If dtSubscribers.Rows.Count > 0 Then
                Try
                    ' The table becomes a semicolon-delimited, double-quoted CSV with a single
                    ' email column. It is then Base64-encoded as the file content of the import
                    ' body.
                    Dim oCSVImport = New clCSVImport With {.Encoding = System.Text.Encoding.UTF8, .Delimiter = ";", .Quote = """", .DecimalPoint = "."}
                    Dim strCSV = oCSVImport.GetCsvFromRecordset(dtSubscribers)
                    Dim strBase64 As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(strCSV))

                    ' Builds the body {"recipientlist_id": list id, "file": {"content": Base64
                    ' CSV, "type": "text/csv"}}.
                    Dim oImport = New JObject
                    oImport.Add("recipientlist_id", kvp.Key)
                    Dim oFile = New JObject
                    oFile.Add("content", strBase64)
                    oFile.Add("type", "text/csv")
                    oImport.Add("file", oFile)
                    Dim byImportdata = System.Text.Encoding.UTF8.GetBytes(oImport.ToString)

                    Dim dictImportParameters = New Dictionary(Of String, String)
                    dictImportParameters.Add("recipient_deleted", "import")
                    Dim strResult = Json.JsonConvert.SerializeObject(oClient.ImportRecipients(byImportdata, dictImportParameters))
                Catch ex As Exception
                    ' A failed import is logged, and the loop continues with the next list.
                    mdLogger.LogException($"{ProviderType} Export Subscriberts", ex)

                End Try
            End If
        Next
    End Sub

    Protected Overrides Sub Init()
        MyBase.Init()
        mstrDefaultList = mdTypes.MakeText(moSettings.GetSetting("defaultList"))
    End Sub

    ''' <summary>
    ''' Maps contact property names to Rapidmail JSON keys, for example PLZ to zip. Both conversion
    ''' methods pass this map to the base class, so reads and writes use the same names.
    ''' </summary>
    Protected Overrides Property dictJsonMapping As New Dictionary(Of String, String) From {
            {"Id", "id"},
            {"Email", "email"},
            {"FirstName", "firstname"},
            {"LastName", "lastname"},
            {"PLZ", "zip"}
        }

    Public Overrides Function GetJsonFromContact(oNewsletterContact As clNewsletterContact) As String

        ' Always uses the Rapidmail converter, so the id is left out of request bodies and custom
        ' fields are written as top-level members.
        Return MyBase.GetJsonFromContact(oNewsletterContact, dictJsonMapping, New RapidMailContactJsonConverter, True)
    End Function

    Public Overrides Function GetObjectFromJson(Of T)(strJson As String) As T
        Return MyBase.GetObjectFromJson(Of T)(strJson, dictJsonMapping, New RapidMailContactJsonConverter)
    End Function

    ''' <summary>
    ''' Matches the response shape {"_embedded": {"recipients": [...]}} that GetContacts,
    ''' GetDesubscribers and SetSubscriptions parse.
    ''' </summary>
    Public Class clNewsletterContactWrapper
        Public Class clEmbeddedList
            Public recipients As List(Of clNewsletterContact)
        End Class
        Public _embedded As clEmbeddedList

    End Class

    Public Class RapidMailContactJsonConverter
        Inherits JsonConverter

        ''' <summary>
        ''' Writes every non-ignored property that the contract allows under its resolved name, but
        ''' skips "id" so the recipient id never appears in a request body. Each CustomFields entry
        ''' is then appended as a top-level property.
        ''' </summary>
        Public Overloads Overrides Sub WriteJson(writer As JsonWriter, ByVal oValue As Object, ByVal serializer As JsonSerializer)
            If Object.ReferenceEquals(oValue, Nothing) Then
                writer.WriteNull()
            Else
                writer.WriteStartObject()
                Dim oContract As JsonObjectContract = serializer.ContractResolver.ResolveContract(oValue.GetType())
                For Each oProperty As JsonProperty In oContract.Properties

                    If Not oProperty.Ignored AndAlso ShouldSerialize(oProperty, oValue) Then
                        Dim strName As String = oProperty.PropertyName

                        Dim oPropertyValue = oProperty.ValueProvider.GetValue(oValue)

                        If Not strName = "id" Then
                            writer.WritePropertyName(strName)
                            ' A converter set on the property takes precedence over the
                            ' serializer's default handling of the value.
                            If oProperty.Converter IsNot Nothing AndAlso oProperty.Converter.CanWrite Then
                                oProperty.Converter.WriteJson(writer, oPropertyValue, serializer)
                            Else
                                serializer.Serialize(writer, oPropertyValue)
                            End If
                        End If
                    End If
                Next
                ' CTypeDynamic requires the value to be a clNewsletterContact, which CanConvert
                ' ensures whenever the converter is selected by type.
                Dim dictValues = (CTypeDynamic(Of clNewsletterContact)(oValue)).CustomFields
                For Each kvp In dictValues
                    writer.WritePropertyName(kvp.Key)
                    writer.WriteValue(kvp.Value)
                Next
                writer.WriteEndObject()
            End If
        End Sub

        Private Shared Function ShouldSerialize(oProperty As JsonProperty, oInstance As Object) As Boolean
            ' A property without a ShouldSerialize predicate is always written.
            Return oProperty.ShouldSerialize Is Nothing OrElse oProperty.ShouldSerialize(oInstance)

        End Function

        Public Overloads Overrides Function CanConvert(objectType As Type) As Boolean
            Return objectType = GetType(clNewsletterContact)

        End Function

        Public Overloads Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
            Dim oJObject As JObject = Json.Linq.JObject.Load(reader)

            ' The contact is built from the email value first and then populated from the same
            ' JSON. A JSON object without an email member throws at this point.
            Dim oContact As New clNewsletterContact(oJObject("email").ToString)
            serializer.Populate(oJObject.CreateReader, oContact)
            ' CustomFields is replaced after populating. Every member whose name starts with
            ' "extra" is then copied into it as text, for example "extra1": "x".
            oContact.CustomFields = New Dictionary(Of String, String)

            For Each oProperty In oJObject.Properties
                If oProperty.Name.StartsWith("extra") Then
                    oContact.CustomFields.Add(oProperty.Name, oProperty.Value.ToString)
                End If
            Next
            Return oContact
        End Function

    End Class
End Class
