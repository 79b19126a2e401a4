' Shared base for newsletter providers. Both constructors load a web setting and then call Init,
' which resolves the ID and primary email field IDs, the subscriber list mapping, custom field
' mapping, excluded fields and monitored fields. Derived classes supply the contact operations,
' DefaultMonitoredFieldIDs and dictJsonMapping, and use the JSON helpers and SendAuthorizedRequest
' to call their service. Init runs inside the base constructor and reads DefaultMonitoredFieldIDs,
' so that override runs before the derived constructor body. It therefore cannot rely on anything
' set there.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Public MustInherit Class clNewsletterBase
    Implements INewsletter

    Protected DataBlock As clDataBlock
    Protected mstrNewsletterIDFieldID As String
    ''' <summary>
    ''' Default primary email field; Init overwrites it from primaryEmailFieldId or resets it to
    ''' this same value.
    ''' </summary>
    Protected mstrPrimaryEmailAddressFieldID As String = "B0821"
    Protected moSettings As clSettings.clWebSetting
    ''' <summary>
    ''' Maps list keys to integer IDs; Init fills it from settings whose key starts with "list".
    ''' </summary>
    Protected mcolSubscriberLists As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Init replaces this only when fieldmappingCustomFields is set. Its keys join the monitored
    ''' fields, and CreateContact hands it to each new contact.
    ''' </summary>
    Protected mcolCustomFieldMapping As New System.Collections.Generic.Dictionary(Of String, String)
    Protected marrMonitoredFields As mdFieldmap.FieldMap.Entry()
    Protected marrExcludedFields As mdFieldmap.FieldMap.Entry()
    Protected mNewsletterDeleteAndAnonymiseAction As enNewsletterDeleteAndAnonymiseAction = enNewsletterDeleteAndAnonymiseAction.enDelete
    Public Enum enNewsletterDeleteAndAnonymiseAction
        <ComponentModel.Description("Löschen")> enDelete = 0
        <ComponentModel.Description("Behalten")> enKeep = 1
    End Enum

    MustOverride Sub UpdateContact(strId As String, oNewsletterContact As clNewsletterContact) Implements INewsletter.UpdateContact
    MustOverride Sub UpdateContact(oNewsletterContact As clNewsletterContact) Implements INewsletter.UpdateContact
    MustOverride Sub UpdateSubscribtion(oContact As clNewsletterContact) Implements INewsletter.UpdateSubscribtion
    MustOverride Sub UpdateSubscribtions(colContacts As IEnumerable(Of clNewsletterContact)) Implements INewsletter.UpdateSubscribtions
    MustOverride Sub DeleteContact(strId As String) Implements INewsletter.DeleteContact
    MustOverride Sub DeleteContact(oNewsletterContact As clNewsletterContact) Implements INewsletter.DeleteContact
    MustOverride Function GetContact(strId As String) As clNewsletterContact Implements INewsletter.GetContact
    MustOverride Function GetContactByEmail(strEmailAddress As String) As clNewsletterContact Implements INewsletter.GetContactByEmail
    MustOverride Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) As IEnumerable(Of clNewsletterContact) Implements INewsletter.GetContacts
    MustOverride Function AddContact(oNewsletterContact As clNewsletterContact) As String Implements INewsletter.AddContact
    MustOverride Function GetDesubscribers(strListId As String, Optional dSince As Date = #1/1/1900#) As Dictionary(Of String, String) Implements INewsletter.GetDesubscribers

    ''' <summary>
    ''' Init runs last, after moSettings is assigned, because every step in it reads the settings.
    ''' </summary>
    Public Sub New(oDatablock As clDataBlock, oSettings As clSettings.clWebSetting)

        Me.DataBlock = oDatablock
        Me.moSettings = oSettings
        Me.Init()

    End Sub
    Public Sub New(oDataBlock As clDataBlock, strCustomer As String)

        Me.DataBlock = oDataBlock
        moSettings = clSettings.clWebSettings.GetWebSetting("Newsletter", strCustomer)
        Me.Init()

    End Sub

    Protected MustOverride ReadOnly Property DefaultMonitoredFieldIDs() As String()
    Public MustOverride ReadOnly Property ProviderType As String Implements INewsletter.ProviderType
    Protected MustOverride Property dictJsonMapping As Dictionary(Of String, String)

    Public Overridable ReadOnly Property NewsletterIDFieldID As String Implements INewsletter.NewsletterIDFieldID
        Get
            Return mstrNewsletterIDFieldID
        End Get
    End Property
    Public Overridable ReadOnly Property PrimaryEmailFieldID As String
        Get
            Return mstrPrimaryEmailAddressFieldID
        End Get
    End Property
    Public Overridable ReadOnly Property JsonMapping As Dictionary(Of String, String)
        Get
            Return dictJsonMapping
        End Get
    End Property
    Public Overridable ReadOnly Property ListMapping As Dictionary(Of String, Integer) Implements INewsletter.ListMapping
        Get
            Return mcolSubscriberLists
        End Get
    End Property
    Public Overridable ReadOnly Property MonitoredFields() As mdFieldmap.FieldMap.Entry() Implements INewsletter.MonitoredFields
        Get
            Return marrMonitoredFields
        End Get
    End Property
    Public Overridable ReadOnly Property MonitoredFieldIDs() As String()
        Get
            Return marrMonitoredFields.Select(Function(oField) oField.FieldID).ToArray
        End Get
    End Property
    Public Overridable ReadOnly Property ExcludedFields() As mdFieldmap.FieldMap.Entry()
        Get
            Return marrExcludedFields
        End Get
    End Property
    Public Overridable ReadOnly Property ExcludedFieldIDs() As String()
        Get
            Return marrExcludedFields.Select(Function(oField) oField.FieldID).ToArray
        End Get
    End Property
    Public Overridable ReadOnly Property DeleteAndAnoymiseAction As enNewsletterDeleteAndAnonymiseAction Implements INewsletter.DeleteAndAnoymiseAction
        Get
            Return mNewsletterDeleteAndAnonymiseAction
        End Get
    End Property

    Public Overridable Function CreateContact(oAddress As clAddress) As clNewsletterContact Implements INewsletter.CreateContact

        ' Each contact gets the custom field mapping and the field ID "B0405".
        Return New clNewsletterContact(oAddress, mcolCustomFieldMapping, "B0405")

    End Function
    Public Overridable Function GetObjectFromJson(Of T)(strJson As String) As T Implements INewsletter.GetObjectFromJson

        ' Passes Nothing as the mapping, unlike the one-argument GetJsonFromContact, which uses
        ' the dictJsonMapping property.
        Return GetObjectFromJson(Of T)(strJson, Nothing)

    End Function
    Public Overridable Function GetObjectFromJson(Of T)(strJson As String, Optional dictJsonMapping As Dictionary(Of String, String) = Nothing, Optional oConverter As JsonConverter = Nothing) As T

        Dim oSettings As New JsonSerializerSettings
        ' Inside this overload the parameter named dictJsonMapping shadows the property of the
        ' same name, so only the passed mapping is used.
        oSettings.ContractResolver = New clNewsletterContact.DeserializationMappingResolver(dictJsonMapping)

        If oConverter IsNot Nothing Then
            oSettings.Converters.Add(oConverter)
        End If

        Return JsonConvert.DeserializeObject(Of T)(strJson, oSettings)

    End Function
    Public Overridable Function GetJsonFromContact(oNewsletterContact As clNewsletterContact) As String Implements INewsletter.GetJsonFromContact

        Return GetJsonFromContact(oNewsletterContact, dictJsonMapping, Nothing)

    End Function
    Public Overridable Function GetJsonFromContact(oNewsletterContact As clNewsletterContact, Optional dictJsonMapping As Dictionary(Of String, String) = Nothing, Optional oConverter As JsonConverter = Nothing, Optional bShouldSerializeId As Boolean = True) As String Implements INewsletter.GetJsonFromContact

        ' Null properties are left out of the JSON. The resolver gets the mapping and whether to
        ' write the Id.
        Dim oSettings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .ContractResolver = New clNewsletterContact.SerializationMappingResolver(dictJsonMapping, bShouldSerializeId)}
        If oConverter IsNot Nothing Then
            oSettings.Converters.Add(oConverter)
        End If

        Return JsonConvert.SerializeObject(oNewsletterContact, Formatting.None, oSettings)

    End Function
    Protected Overridable Sub Init()

        ' An empty or missing newsletteridField falls back to "B0405".
        If mdTools.IsNotEmpty(mdTypes.MakeText(Me.moSettings.GetSetting("newsletteridField"))) Then
            mstrNewsletterIDFieldID = mdTypes.MakeText(Me.moSettings.GetSetting("newsletteridField"))
        Else
            mstrNewsletterIDFieldID = "B0405"
        End If
        If mdTools.IsNotEmpty(mdTypes.MakeText(Me.moSettings.GetSetting("primaryEmailFieldId"))) Then
            mstrPrimaryEmailAddressFieldID = mdTypes.MakeText(Me.moSettings.GetSetting("primaryEmailFieldId"))
        Else
            Me.mstrPrimaryEmailAddressFieldID = "B0821"
        End If

        For Each oSetting As clSettings.clWebSettingParam In Me.moSettings.colSettings
            ' The key test is case-sensitive. A value has the form "key|id", so "News|12" adds
            ' News mapped to 12. A value without "|" is skipped, and a repeated list key makes
            ' Dictionary.Add throw.
            If oSetting.Key.StartsWith("list") Then
                Dim arrValues() As String = oSetting.Value.Split("|")
                If arrValues.Length > 1 Then
                    Me.mcolSubscriberLists.Add(mdTypes.MakeText(arrValues(0)), mdTypes.MakeInt(arrValues(1)))
                End If
            End If
        Next

        ' excludeFields may be separated by commas, semicolons or spaces, and empty entries are
        ' dropped; only IDs present in the field map end up here.
        marrExcludedFields = (From oField In mdGlobals.FieldMap.Values Where oField.FieldID.IsAnyOf(mdTypes.MakeText(moSettings.GetSetting("excludeFields")).Split({",", ";", " "}, StringSplitOptions.RemoveEmptyEntries))).ToArray
        If mdTools.IsNotEmpty(mdTypes.MakeText(moSettings.GetSetting("fieldmappingCustomFields"))) Then
            mcolCustomFieldMapping = clCustomFieldMapping.FromText(mdTypes.MakeText(moSettings.GetSetting("fieldmappingCustomFields"))).FieldMappings(Nothing)
        End If
        ' The raw setting is converted straight to the enum (0 delete, 1 keep), replacing the
        ' enDelete default set on the field.
        mNewsletterDeleteAndAnonymiseAction = CType(moSettings.GetSetting("deleteAnonymiseAction"), enNewsletterDeleteAndAnonymiseAction)

        ' Monitored fields are field-map entries whose ID appears in DefaultMonitoredFieldIDs or
        ' in the custom mapping keys, minus the excluded entries. Except also removes duplicates.
        ' This line must stay after the exclusion and mapping steps, which it depends on.
        marrMonitoredFields = (From oField In mdGlobals.FieldMap.Values Where oField.FieldID.IsAnyOf(DefaultMonitoredFieldIDs.Union(mcolCustomFieldMapping.Keys).ToArray)).ToArray.Except(marrExcludedFields).ToArray

    End Sub
    Protected Overridable Function SendAuthorizedRequest(strUrl As String, strToken As String, Optional strMethod As String = "GET", Optional byteData() As Byte = Nothing, Optional strContentType As String = "application/json") As HttpWebResponse

        ' The WebRequest is narrowed implicitly to HttpWebRequest, so strUrl needs an http or
        ' https address for the assignment to succeed.
        Dim oRequest As HttpWebRequest = WebRequest.Create(strUrl)
        ' strToken is sent as the Authorization header exactly as given, so any scheme prefix must
        ' already be part of it.
        oRequest.Headers.Add("Authorization", strToken)
        oRequest.Method = strMethod
        oRequest.Timeout = 5000
        oRequest.Accept = "application/json"

        If byteData IsNot Nothing Then
            ' The body is written only for POST, PUT or PATCH, matched exactly in uppercase; for
            ' any other method byteData is ignored.
            If strMethod = "POST" OrElse strMethod = "PUT" OrElse strMethod = "PATCH" Then
                oRequest.ContentLength = byteData.Length
                oRequest.ContentType = strContentType
                Using oStream As Stream = oRequest.GetRequestStream
                    oStream.Write(byteData, 0, byteData.Length)
                    oStream.Close()
                End Using
            End If
        End If

        ' GetResponse throws WebException for error status codes and timeouts; it is logged and
        ' rethrown unchanged. The caller receives the open response and must dispose it.
        Try
            Return oRequest.GetResponse
        Catch ex As WebException
            LogException("clNewsletterBase.SendAuthorizedRequest", ex)
            Throw
        End Try
    End Function

End Class
