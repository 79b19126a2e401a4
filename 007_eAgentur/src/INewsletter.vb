' Abstracts a newsletter provider. Contacts are read by ID, by e-mail address or page by page,
' created from a clAddress, and added, updated or deleted, and their subscriptions can be updated.
' Newtonsoft.Json helpers convert contacts to and from JSON.
Imports Newtonsoft.Json

Public Interface INewsletter
    Function GetContact(strId As String) As clNewsletterContact
    Function GetContactByEmail(strEmailAddress As String) As clNewsletterContact
    Function CreateContact(oAddress As clAddress) As clNewsletterContact
    ''' <summary>
    ''' nCount defaults to 100 and nPage to 1, so a call without arguments asks for page 1 of 100
    ''' contacts.
    ''' </summary>
    Function GetContacts(Optional nCount As Integer = 100, Optional nPage As Integer = 1) As IEnumerable(Of clNewsletterContact)
    Function AddContact(oNewsletterContact As clNewsletterContact) As String

    Sub UpdateContact(ByVal strId As String, oNewsletterContact As clNewsletterContact)
    Sub UpdateContact(oNewsletterContact As clNewsletterContact)

    Sub UpdateSubscribtion(oContact As clNewsletterContact)
    Sub UpdateSubscribtions(colContacts As IEnumerable(Of clNewsletterContact))

    Sub DeleteContact(ByVal strId As String)
    Sub DeleteContact(oNewsletterContact As clNewsletterContact)

    Function GetDesubscribers(strListId As String, Optional dSince As Date = #1/1/1900#) As Dictionary(Of String, String)

    Function GetJsonFromContact(oNewsletterContact As clNewsletterContact) As String
    ''' <summary>
    ''' Callers can also pass a field mapping, a JsonConverter and whether the Id is serialized,
    ''' which defaults to True.
    ''' </summary>
    Function GetJsonFromContact(oNewsletterContact As clNewsletterContact, Optional dictJsonMapping As Dictionary(Of String, String) = Nothing, Optional oConverter As JsonConverter = Nothing, Optional bShouldSerializeId As Boolean = True) As String

    Function GetObjectFromJson(Of T)(strJson As String) As T

    ReadOnly Property NewsletterIDFieldID As String
    ReadOnly Property ListMapping As Dictionary(Of String, Integer)
    ReadOnly Property MonitoredFields As mdFieldmap.FieldMap.Entry()
    ReadOnly Property ProviderType As String
    ReadOnly Property DeleteAndAnoymiseAction As clNewsletterBase.enNewsletterDeleteAndAnonymiseAction

End Interface
