' Wraps three SOAP services of the BaFin reporting portal: the message inbox, the search over
' submitted reports and their feedback, and the AIFMD report upload. Both constructors store the
' account credentials and then call InitClients. InitClients builds one client per service, sets
' its URL, proxy, timeouts and credentials, and attaches one shared message inspector that logs
' each request and reply. Each public query or upload turns its arguments into the service's
' request types and runs the call on the thread pool with a security header added for that call.
' It then copies the German-named response fields into the nested plain data classes.
' clBafinAccountConfiguration keeps the account settings as XML and stores the password only in
' encrypted form.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports mimevel.common.crypto
Imports mimevel.common.Exceptions
Imports mimevel.soapclients

Public Class clBafinAPI
    Implements IDisposable

    ''' <summary>
    ''' Created once by InitClients and reused for every call of this instance; Dispose closes them.
    ''' </summary>
    Private moBafinAifmdClient As bafin.aifmd.MVP_aifmdClient
    Private moBafinInboxClient As bafin.inbox.MvpPostfach_extClient
    Private moBafinProtocolClient As bafin.protokoll.SucheMvpProtokoll_extClient
    ''' <summary>
    ''' One inspector instance is attached to all three endpoints, so its last request and reply
    ''' reflect the most recent call on any of the clients.
    ''' </summary>
    Private moSoapInspector As New SoapInspectorBehavior
    ''' <summary>
    ''' Read only by GetBafinAifmdClient during construction, so it picks the AIFMD endpoint once;
    ''' the inbox and protocol clients use the same URL either way.
    ''' </summary>
    Private mbUseTestSystem As Boolean = True
    Private mstrUsername As String
    Private mstrPassword As String
    Private mstrClientId As String

    ''' <summary>
    ''' Only the AIFMD service has a separate test and production address; inbox and protocol share
    ''' one address for both systems.
    ''' </summary>
    Private Const INBOX_URL As String = "https://portal.mvp.bafin.de:444/services/ws/inbox"
    Private Const PROTOCOL_URL As String = "https://portal.mvp.bafin.de:444/services/ws/protokoll"
    Private Const AIFMD_URL_TEST_SYSTEM As String = "https://portal.mvp.bafin.de:444/services/ws/t_aifmd"
    Private Const AIFMD_URL_PROD_SYSTEM As String = "https://portal.mvp.bafin.de:444/services/ws/aifmd"

    ''' <summary>
    ''' One inbox message as returned by GetInbox; each list holds one entry per language the
    ''' service returned for that part of the message.
    ''' </summary>
    Public Class clBafinInboxItem

        Public Property MessageID As String
        Public Property MessageDate As Date?
        ''' <summary>
        ''' Sizes reuses the text type, so the content size of each language version is kept as text
        ''' in Value.
        ''' </summary>
        Public Property Subjects As New List(Of clBafini18nText)
        Public Property Sizes As New List(Of clBafini18nText)
        Public Property Attachments As New List(Of clBafinAttachments)
        Public Property Descriptions As New List(Of clBafinDescription)
        Public Property Read As Boolean
        Public Property CategoryId As String
        Public Property ValidUntil As Date?
        Public Property TargetGroup As clBafinTargetGroup

    End Class

    ''' <summary>
    ''' Plain holder whose arrays have the same shape as the inbox filter arrays of the same names.
    ''' </summary>
    Public Class clBafinTargetGroup
        Public Property specialisedProcedureId As String()
        Public Property entitySubjectToNotificationId As String()

        Public Property unit As String()
        Public Property reportingChannelId As String()
    End Class


    ''' <summary>
    ''' Attachment metadata for one language; GetInbox fills it through the full constructor and
    ''' always passes True for LanguageSet.
    ''' </summary>
    Public Class clBafinAttachments
        Public Sub New()
        End Sub

        Public Sub New(strLanguage As String, strLanguageSet As Boolean, strName As String, strType As String, nSize As Integer)
            Language = strLanguage
            LanguageSet = strLanguageSet
            Name = strName
            Type = strType
            Size = nSize
        End Sub

        Public Property Language As String
        Public Property LanguageSet As Boolean
        Public Property Name As String
        Public Property Type As String
        Public Property Size As Integer

    End Class

    ''' <summary>
    ''' Describes a message in one language by category, procedure, entity and reporting channel,
    ''' each as the text the service returned.
    ''' </summary>
    Public Class clBafinDescription
        Public Sub New()
        End Sub

        Public Sub New(strLanguage As String, strLanguageSet As Boolean, strCategory As String, strProcedure As String, strEntitySubject As String, strReportingChannel As String)
            Language = strLanguage
            LanguageSet = strLanguageSet
            Category = strCategory
            Procedure = strProcedure
            EntitySubject = strEntitySubject
            ReportingChannel = strReportingChannel
        End Sub

        Public Property Language As String
        Public Property LanguageSet As Boolean
        Public Property Category As String
        Public Property Procedure As String
        Public Property EntitySubject As String
        Public Property ReportingChannel As String
    End Class

    ''' <summary>
    ''' One submitted report from the protocol search, filled by GetProtokollAsync.
    ''' </summary>
    Public Class clBafinProtocolItem
        Public Property ReportingTimeStamp As Date
        Public Property ReportingType As String
        Public Property LiabilityProviderId As String
        Public Property SubmissionId As String
        Public Property ReportingChannel As String
        Public Property Status As String
        Public Property FileName As String
        Public Property CustomerReference As String
        Public Property ReportingId As String
        ''' <summary>
        ''' Stays Nothing when the service sent no feedback for the report; Designations is never
        ''' Nothing, only empty.
        ''' </summary>
        Public Property Answer As clBafinProtocolAnswer
        Public Property Designations As New List(Of clBafinProtocolDesignation)
    End Class

    ''' <summary>
    ''' Feedback on one report. FileName, FileType and FileSize keep their defaults (Nothing,
    ''' Nothing, 0) when the feedback has no file.
    ''' </summary>
    Public Class clBafinProtocolAnswer
        Public Property Text As New List(Of clBafini18nText)
        Public Property FileName As String
        Public Property FileType As String
        Public Property FileSize As Integer

    End Class

    ''' <summary>
    ''' One designation entry of a protocol item; Language holds the name of the service's language
    ''' enum value.
    ''' </summary>
    Public Class clBafinProtocolDesignation
        Public Property ReportingType As String
        Public Property LiabilityProviderId As String
        Public Property SubmissionId As String
        Public Property ReportingChannel As String
        Public Property Status As String
        Public Property Language As String

    End Class

    ''' <summary>
    ''' Built by GetRueckMeldung. Designations holds only the text values with their languages
    ''' dropped, and Data stays Nothing unless the service marked the file size as specified.
    ''' </summary>
    Public Class clBafinAnswer
        Public Property Designations As String()
        Public Property FileName As String
        Public Property Data As Byte()
    End Class

    ''' <summary>
    ''' Text in one language. LanguageSet mirrors the service's "language specified" flag for
    ''' protocol feedback and is always True for inbox data.
    ''' </summary>
    Public Class clBafini18nText
        Public Sub New()
        End Sub

        Public Sub New(strLanguage As String, strLanguageSet As Boolean, strValue As String)
            Language = strLanguage
            LanguageSet = strLanguageSet
            Value = strValue
        End Sub

        Public Property Language As String
        Public Property LanguageSet As Boolean
        Public Property Value As String
    End Class

    ''' <summary>
    ''' Stays at its defaults (Nothing strings, Date.MinValue) when the upload response has no body
    ''' or no out part.
    ''' </summary>
    Public Class clReportUploadResult
        Public Property CustomerReference As String
        Public Property BafinReportId As String
        Public Property UploadTime As Date
    End Class

    ''' <summary>
    ''' The fields must be set before InitClients, which reads them to build the clients and to tell
    ''' the inspector which password to mask.
    ''' </summary>
    Public Sub New(strUsername As String,
                   strClientId As String,
                   strPassword As String,
                   Optional bUseTestSystem As Boolean = True)
        mstrUsername = strUsername
        mstrClientId = strClientId
        mstrPassword = strPassword
        mbUseTestSystem = bUseTestSystem

        InitClients()
    End Sub


    ''' <summary>
    ''' The password is read through Bafin_Passwort, so it arrives decrypted; the haftungsgeber id
    ''' of the account becomes the client id used in the AIFMD user name token.
    ''' </summary>
    Public Sub New(mConfigurationType As clFileTransmission.enTransmissionType,
                   oAccount As clBafinAccountConfiguration,
                   Optional bUseTestSystem As Boolean = True)
        mstrUsername = oAccount.Bafin_AccountID
        mstrClientId = oAccount.Bafin_HaftungsgeberId
        mstrPassword = oAccount.Bafin_Passwort
        mbUseTestSystem = bUseTestSystem
        InitClients()
    End Sub


    ''' <summary>
    ''' Serialized to XML under the root element "config" (see GetSerializer) and also to JSON; only
    ''' the encrypted password form is ever written.
    ''' </summary>
    <Serializable, Xml.Serialization.XmlTypeAttribute(TypeName:="BafinAccountConfiguration"), Newtonsoft.Json.JsonObjectAttribute(Title:="BafinAccountConfiguration")>
    Public Class clBafinAccountConfiguration

        ''' <summary>
        ''' Backing store for both password properties; it always holds the encrypted form when set
        ''' through Bafin_Passwort.
        ''' </summary>
        Private mstrPassword As String

        Public Property Bafin_AccountID As String

        ''' <summary>
        ''' Exposes the stored string unchanged, so XML and JSON write and read the encrypted value
        ''' under the element name Bafin_Passwort without encrypting it a second time.
        ''' </summary>
        <Xml.Serialization.XmlElement(ElementName:="Bafin_Passwort"), Newtonsoft.Json.JsonPropertyAttribute(PropertyName:="Bafin_Passwort")>
        Public Property Bafin_XMLPasswort As String
            Get
                Return mstrPassword
            End Get
            Set(value As String)
                mstrPassword = value
            End Set
        End Property

        ''' <summary>
        ''' The getter decrypts the stored value. If decryption throws, it returns the stored text
        ''' as it is, so a password saved without encryption is still usable. The setter always
        ''' encrypts.
        ''' </summary>
        <Xml.Serialization.XmlIgnore(), Newtonsoft.Json.JsonIgnore()>
        Public Property Bafin_Passwort As String
            Get
                Try
                    Return clCryptoAPI.DecryptSavedPasswordAes(mstrPassword)
                Catch ex As Exception
                    Return mstrPassword
                End Try
            End Get
            Set(value As String)
                mstrPassword = clCryptoAPI.EncryptSavedPasswordAes(value)
            End Set
        End Property

        ''' <summary>
        ''' Combined with the account id by GetUserNameToken for the AIFMD service.
        ''' </summary>
        Public Property Bafin_HaftungsgeberId As String

        ''' <summary>
        ''' Pairs an issuer id with a full account of its own, which replaces the default account
        ''' for that issuer in GetConfiguration.
        ''' </summary>
        Public Class clBafinAccountIssuerConfiguration
            Inherits XmlSerializableObject


            Public Property IssuerId As String

            ''' <summary>
            ''' Excluded from both serializers, so it is lost after a round trip through XML or
            ''' JSON.
            ''' </summary>
            <Xml.Serialization.XmlIgnore(), Newtonsoft.Json.JsonIgnore()>
            Public Property IssuerName As String

            Public Property Account As New clBafinAccountConfiguration

        End Class

        ''' <summary>
        ''' Nothing when the stored XML has no issuer entries; GetConfiguration checks for this.
        ''' </summary>
        Public Property IssuerAccounts() As clBafinAccountIssuerConfiguration()

        ''' <summary>
        ''' Only the AIFMD type is supported; any other type throws before settings are read. The
        ''' default account comes from the stored settings XML. With an issuer given, the first
        ''' issuer entry whose IssuerId equals riIssuer.Key is returned whole and is not merged with
        ''' the default. Example: issuer entries "A" and "B" with a key of "B" return B's account;
        ''' key "C" returns the default.
        ''' </summary>
        Public Shared Function GetConfiguration(oType As clFileTransmission.enTransmissionType, riIssuer As clRowIdentifier) As clBafinAccountConfiguration
            Dim oDefaultConfig As clBafinAccountConfiguration
            Select Case oType
                Case clFileTransmission.enTransmissionType.enAIFMD
                    oDefaultConfig = FromXML(Settings.DBProps.BafinAccountConfiguration.StringValue)
                Case Else
                    Throw New NotImplementedException()
            End Select

            ' With no issuer, or no issuer entries, the default account is returned as it is.
            If riIssuer IsNot Nothing AndAlso oDefaultConfig IsNot Nothing AndAlso oDefaultConfig.IssuerAccounts IsNot Nothing Then
                For Each oIssuerAccount As clBafinAccountConfiguration.clBafinAccountIssuerConfiguration In oDefaultConfig.IssuerAccounts
                    If oIssuerAccount.IssuerId.Equals(riIssuer.Key) Then
                        Return oIssuerAccount.Account
                    End If
                Next
            End If

            Return oDefaultConfig
        End Function

        ''' <summary>
        ''' Checks the account id and the decrypted password only; an empty haftungsgeber id still
        ''' counts as valid.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                If String.IsNullOrEmpty(Bafin_AccountID) OrElse String.IsNullOrEmpty(Bafin_Passwort) Then
                    Return False
                End If
                Return True

            End Get
        End Property

        Function ToXML() As String
            Return ToXML(Me)
        End Function

        ''' <summary>
        ''' Writes UTF-8 with no XML declaration and with indentation, then decodes the buffered
        ''' bytes back to a string with the same encoding.
        ''' </summary>
        Public Shared Function ToXML(oConfig As clBafinAccountConfiguration) As String
            Dim xset As New Xml.XmlWriterSettings With {
                .Encoding = Text.Encoding.UTF8,
                .OmitXmlDeclaration = True,
                .Indent = True
            }


            Using oStream As New IO.MemoryStream
                Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(oStream, xset)
                    Dim xmlnamespace As New Xml.Serialization.XmlSerializerNamespaces
                    ' Adding the empty prefix and namespace pair stops the serializer from
                    ' emitting its default xsi and xsd namespace declarations on the root element.
                    xmlnamespace.Add("", "")
                    GetSerializer.Serialize(writer, oConfig, xmlnamespace)
                    Return xset.Encoding.GetString(oStream.ToArray)
                End Using
            End Using

        End Function

        ''' <summary>
        '''   Loads the Bafin account configuration from the provided xml-string.
        ''' </summary>
        Public Shared Function FromXML(strXML As String) As clBafinAccountConfiguration
            ' Empty or whitespace-only input gives a new empty configuration without parsing.
            ' Malformed XML, which XmlSerializer reports as InvalidOperationException, is logged
            ' and also gives a new empty configuration. Callers therefore get an object rather
            ' than Nothing on both paths.
            Dim oSerializer As Xml.Serialization.XmlSerializer = GetSerializer()

            Try
                If mdTools.IsEmpty(MakeText(strXML).Trim) Then
                    Return New clBafinAccountConfiguration
                End If

                Return DirectCast(oSerializer.Deserialize(New clXmlStringReader(strXML)), clBafinAccountConfiguration)

            Catch oEX As InvalidOperationException

                ' Only InvalidOperationException is caught; any other exception reaches the
                ' caller.
                LogException("Set BafinConfiguration", oEX)

                Return New clBafinAccountConfiguration

            End Try

        End Function

        ''' <summary>
        ''' Uses the same cached serializer for reading and writing, with root "config" and the
        ''' issuer type registered as an extra type so IssuerAccounts round-trips.
        ''' </summary>
        Private Shared Function GetSerializer() As Xml.Serialization.XmlSerializer
            Return GetCachedXmlSerializer(GetType(clBafinAccountConfiguration), Nothing, {GetType(clBafinAccountIssuerConfiguration)}, New Xml.Serialization.XmlRootAttribute("config"), Nothing, Nothing)
        End Function

    End Class

    ''' <summary>
    ''' Client-side hook that WCF calls around every request and reply on the endpoints it is
    ''' attached to; it keeps the last XML of each direction and logs it.
    ''' </summary>
    Friend Class SoapMessageInspector
        Implements IClientMessageInspector

        Private mstrPasswordToReplace As String
        Public Property LastRequestXml() As String
        Public Property LastResponseXml() As String

        Public Function BeforeSendRequest(ByRef request As System.ServiceModel.Channels.Message, ByVal channel As System.ServiceModel.IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest
            ' Every occurrence of the account password in the request text is replaced by a mask
            ' before the text is stored and logged.
            LastRequestXml = request.ToString().Replace(mstrPasswordToReplace, "XXXXXXXXXXXXX")
            LogInfo("SOAP", "LastRequest", LastRequestXml)
            ' The return value becomes the correlation state passed to AfterReceiveReply, which
            ' does not use it.
            Return request
        End Function

        Public WriteOnly Property PasswordToReplace As String
            Set(value As String)
                mstrPasswordToReplace = value
            End Set
        End Property

        Public Sub AfterReceiveReply(ByRef reply As System.ServiceModel.Channels.Message,
                                     ByVal correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply
            ' The reply is stored and logged without masking.
            LastResponseXml = reply.ToString()
            LogInfo("SOAP", "LastResponse", LastResponseXml)

        End Sub

    End Class

    ''' <summary>
    ''' Endpoint behavior whose only job is to register the inspector on the client runtime; the
    ''' dispatch, validation and binding hooks are left empty because only the client side is used
    ''' here.
    ''' </summary>
    Friend Class SoapInspectorBehavior
        Implements IEndpointBehavior

        Private ReadOnly inspector_ As New SoapMessageInspector()
        Public ReadOnly Property LastRequestXml As String
            Get
                Return inspector_.LastRequestXml
            End Get
        End Property

        Public ReadOnly Property LastResponseXml As String
            Get
                Return inspector_.LastResponseXml
            End Get
        End Property

        Public WriteOnly Property PasswordToReplace As String
            Set(value As String)
                inspector_.PasswordToReplace = value
            End Set
        End Property

        Public Sub AddBindingParameters(ByVal endpoint As ServiceEndpoint,
                                        ByVal bindingParameters As BindingParameterCollection) _
            Implements IEndpointBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyDispatchBehavior(ByVal endpoint As ServiceEndpoint,
                                         ByVal endpointDispatcher As EndpointDispatcher) _
            Implements IEndpointBehavior.ApplyDispatchBehavior
        End Sub

        Public Sub Validate(ByVal endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
        End Sub

        Public Sub ApplyClientBehavior(ByVal endpoint As ServiceEndpoint,
                                       ByVal clientRuntime As System.ServiceModel.Dispatcher.ClientRuntime) _
            Implements IEndpointBehavior.ApplyClientBehavior
            ' WCF calls this when a client's channel factory opens. Because the same behavior is
            ' added to all three endpoints, the one inspector ends up on each client.
            clientRuntime.ClientMessageInspectors.Add(inspector_)
        End Sub

    End Class


    ''' <summary>
    ''' Returns an empty list when the service finds nothing. Filter names that are not valid enum
    ''' names throw from GetProtokoll_IntAsync before any request is sent.
    ''' </summary>
    Public Async Function GetProtokollAsync(
                    dReportingTimeFrom As Date?,
                    dReportingTimeUntil As Date?,
                    arrReportingIds As Integer?(),
                    arrReportingTypes As String(),
                    arrLiabilityProviderIds As String(),
                    arrSubMissionIds As String(),
                    arrStatus As String(),
                    arrReportingChannels As String(),
                    arrFileNamePatterns As String(),
                    arrCustomerReferencePatterns As String()
                    ) As Task(Of List(Of clBafinProtocolItem))
        Dim oResult As New List(Of clBafinProtocolItem)
        ' The request is built and sent on the thread pool, and the awaited response is mapped
        ' here afterwards.
        Dim oBafinResult = Await Task.Run(Of bafin.protokoll.sucheMvpProtokollResponse)(
            Async Function()
                Return Await GetProtokoll_IntAsync(dReportingTimeFrom,
                                                   dReportingTimeUntil,
                                                   arrReportingIds,
                                                   arrReportingTypes,
                                                   arrLiabilityProviderIds,
                                                   arrSubMissionIds,
                                                   arrStatus,
                                                   arrReportingChannels,
                                                   arrFileNamePatterns,
                                                   arrCustomerReferencePatterns)
            End Function
        )

        ' Every level of the response is checked, so a missing result part yields an empty list
        ' rather than an exception.
        If oBafinResult IsNot Nothing AndAlso oBafinResult.suchergebnis IsNot Nothing Then
            With oBafinResult.suchergebnis
                If Not .meldung Is Nothing Then

                    For Each oProtocol In .meldung
                        Dim oClassProtocol As New clBafinProtocolItem
                        oClassProtocol.ReportingTimeStamp = oProtocol.meldezeitpunkt
                        oClassProtocol.ReportingType = oProtocol.verfahrenId
                        oClassProtocol.LiabilityProviderId = oProtocol.haftungsgeberId
                        oClassProtocol.SubmissionId = oProtocol.einreichungId
                        oClassProtocol.Status = oProtocol.statusId
                        oClassProtocol.ReportingChannel = oProtocol.meldewegId
                        oClassProtocol.FileName = oProtocol.dateiname
                        oClassProtocol.CustomerReference = oProtocol.kundenreferenz
                        ' The report id is converted to text with MakeText, so ReportingId is
                        ' always a string.
                        oClassProtocol.ReportingId = MakeText(oProtocol.meldungId)

                        If oProtocol.rueckmeldung IsNot Nothing Then
                            With oProtocol.rueckmeldung
                                Dim oClassAnswer As New clBafinProtocolAnswer
                                If .text IsNot Nothing Then
                                    For Each oText In .text
                                        ' The language enum is stored by name, and
                                        ' spracheSpecified goes to LanguageSet, so callers can
                                        ' tell a language the service actually sent from the
                                        ' enum's default value.
                                        oClassAnswer.Text.Add(New clBafini18nText(oText.sprache.ToString(), oText.spracheSpecified, oText.Value))
                                    Next
                                End If
                                If .datei IsNot Nothing Then

                                    oClassAnswer.FileName = .datei.name
                                    ' Only the file's metadata is copied; the protocol search
                                    ' result carries no file content here.
                                    oClassAnswer.FileSize = .datei.groesse
                                    oClassAnswer.FileType = .datei.typ
                                End If
                                oClassProtocol.Answer = oClassAnswer
                            End With
                        End If

                        If oProtocol.bezeichnungen IsNot Nothing Then

                            For Each oProtocolDesignation In oProtocol.bezeichnungen

                                Dim oClassDesignation As New clBafinProtocolDesignation
                                oClassDesignation.ReportingType = oProtocolDesignation.verfahren
                                oClassDesignation.LiabilityProviderId = oProtocolDesignation.haftungsgeber
                                oClassDesignation.SubmissionId = oProtocolDesignation.einreichung
                                oClassDesignation.Status = oProtocolDesignation.status
                                oClassDesignation.ReportingChannel = oProtocolDesignation.meldeweg
                                ' Designation language is stored as the enum name, and no
                                ' specified flag is kept for it.
                                oClassDesignation.Language = oProtocolDesignation.sprache.ToString
                                oClassProtocol.Designations.Add(oClassDesignation)

                            Next
                        End If

                        oResult.Add(oClassProtocol)
                    Next
                End If
            End With
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Checks run before any network call. The file name must begin with "AIFM_" (case-sensitive),
    ''' and a non-empty customer reference may have at most 20 characters. Example: a 21-character
    ''' reference throws at once, while an empty or Nothing reference is sent as given.
    ''' </summary>
    Public Async Function UploadAIFMReportAsync(strFileName As String, strCustomerReference As String, arrFileData As Byte()) As Task(Of clReportUploadResult)

        Dim oReturn As New clReportUploadResult
        ' UploadAIFMReport_IntAsync repeats this check, so it also holds for direct calls to that
        ' method.
        If Not strFileName.StartsWith("AIFM_") Then Throw New MimevelException("Filename must start with AIFM_")
        If mdTools.IsNotEmpty(strCustomerReference) AndAlso strCustomerReference.Length > 20 Then Throw New MimevelException("max length of customerreference is 20")

        Dim oReport = Await UploadAIFMReport_IntAsync(strFileName, strCustomerReference, arrFileData)
        If oReport IsNot Nothing AndAlso
        oReport.Body IsNot Nothing AndAlso
        oReport.Body.out IsNot Nothing Then
            oReturn.UploadTime = oReport.Body.out.meldezeitpunkt
            ' The report id assigned by BaFin is kept as text, so callers can later pass it to the
            ' protocol or feedback searches.
            oReturn.BafinReportId = MakeText(oReport.Body.out.meldungsId)
            oReturn.CustomerReference = oReport.Body.out.kundenreferenz
        End If

        Return oReturn
    End Function

    ''' <summary>
    ''' Same rules as UploadAIFMReportAsync but with the prefix "AIF_". "AIFM_x.xml" is rejected
    ''' here because its fourth character is "M", not "_".
    ''' </summary>
    Public Async Function UploadAIFReportAsync(strFileName As String, strCustomerReference As String, arrFileData As Byte()) As Task(Of clReportUploadResult)

        Dim oReturn As New clReportUploadResult
        If Not strFileName.StartsWith("AIF_") Then Throw New MimevelException("Filename must start with AIF_")
        If mdTools.IsNotEmpty(strCustomerReference) AndAlso strCustomerReference.Length > 20 Then Throw New MimevelException("max length of customerreference is 20")

        Dim oReport = Await UploadAIFReport_IntAsync(strFileName, strCustomerReference, arrFileData)
        If oReport IsNot Nothing AndAlso
        oReport.Body IsNot Nothing AndAlso
        oReport.Body.out IsNot Nothing Then
            oReturn.UploadTime = oReport.Body.out.meldezeitpunkt
            oReturn.BafinReportId = MakeText(oReport.Body.out.meldungsId)
            oReturn.CustomerReference = oReport.Body.out.kundenreferenz
        End If

        Return oReturn

    End Function


    ''' <summary>
    ''' Succeeds only if a feedback search for a fixed id completes without any exception; an empty
    ''' result still counts as success. It uses the portal credentials of the protocol client, so
    ''' the AIFMD user name token is not exercised.
    ''' </summary>
    Public Async Function TestAccountAsync() As Task(Of Boolean)
        Try
            Dim oAnswer = Await Task.Run(Of bafin.protokoll.sucheMvpRueckmeldungResponse)(
                Async Function()
                    ' Same call pattern as GetRueckMeldungen_IntAsync: the header is added inside
                    ' the scope of this channel before the call starts.
                    Dim oOperationContextScope As New OperationContextScope(moBafinProtocolClient.InnerChannel)
                    OperationContext.Current.OutgoingMessageHeaders.Add(New SecurityHeader(mstrUsername, mstrPassword))
                    Return Await moBafinProtocolClient.sucheMvpRueckmeldungAsync({1234567})
                End Function
            )
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Blocks on the async call through Result, so service errors reach the caller wrapped in an
    ''' AggregateException.
    ''' </summary>
    Public Function GetRueckMeldung(nMeldungsId As Integer) As List(Of clBafinAnswer)

        Dim oResult As New List(Of clBafinAnswer)
        ' oListAnswers is used without a Nothing check, so the response object must always be
        ' present for this method to work.
        Dim oListAnswers As bafin.protokoll.sucheMvpRueckmeldungResponse = GetRueckMeldung_IntAsync(nMeldungsId).Result


        If Not oListAnswers.suchergebnis Is Nothing Then
            If Not oListAnswers.suchergebnis.rueckmeldung Is Nothing Then
                For Each oAnswer In oListAnswers.suchergebnis.rueckmeldung
                    Dim ostrAnswer As New clBafinAnswer
                    If Not oAnswer.text Is Nothing Then
                        Dim strListDesignation As New List(Of String)
                        For Each oText In oAnswer.text
                            ' Only the text values are kept, in the order the service sent them.
                            strListDesignation.Add(oText.Value)
                        Next
                        ostrAnswer.Designations = strListDesignation.ToArray

                    End If
                    If Not oAnswer.datei Is Nothing Then
                        With oAnswer.datei
                            ' File name and content are taken only when the size is flagged as
                            ' specified. The Base64 round trip yields a new array with the same
                            ' bytes.
                            If .groesseSpecified Then
                                ostrAnswer.FileName = .name
                                Dim strBase64 As String = Convert.ToBase64String(.Value)
                                ostrAnswer.Data = Convert.FromBase64String(strBase64)

                            End If
                        End With
                    End If
                    oResult.Add(ostrAnswer)
                Next
            End If
        End If

        Return oResult

    End Function

    ''' <summary>
    ''' Synchronous wrapper that blocks on GetInbox_IntAsync. Filters left as Nothing are not sent,
    ''' and an empty or missing result gives an empty list.
    ''' </summary>
    Public Function GetInbox(dFrom As Date?,
                             dUntil As Date?,
                             messageValidFrom As Date?,
                             messageValidTo As Date?,
                             bRead As Boolean?,
                             arrCategories As String(),
                             arrReportingTypes As String(),
                             arrBafinIDs As String(),
                             arrMessageIds As String(),
                             arrUnits As String(),
                             arrReportingChannels As String()) As List(Of clBafinInboxItem)


        Dim oResult As New List(Of clBafinInboxItem)
        ' Blocking through Result wraps any service or enum-parse error in an AggregateException.
        Dim oListMessages As bafin.inbox.searchMessageMetadataResponse = GetInbox_IntAsync(dFrom,
                                                                               dUntil,
                                                                               messageValidFrom,
                                                                               messageValidTo,
                                                                               bRead,
                                                                               arrCategories,
                                                                               arrReportingTypes,
                                                                               arrBafinIDs,
                                                                               arrMessageIds,
                                                                               arrUnits,
                                                                               arrReportingChannels).Result

        If oListMessages IsNot Nothing Then
            If oListMessages.result IsNot Nothing Then
                If oListMessages.result.messageMetadata IsNot Nothing Then

                    For Each message In oListMessages.result.messageMetadata

                        Dim oResultItem As New clBafinInboxItem
                        oResultItem.MessageID = message.messageId
                        oResultItem.MessageDate = message.messageDate
                        If message.messageSubject IsNot Nothing Then
                            For Each oMsgSubject In message.messageSubject
                                ' Inbox language data carries no specified flag here, so
                                ' LanguageSet is always True.
                                oResultItem.Subjects.Add(New clBafini18nText(oMsgSubject.language.ToString, True, oMsgSubject.Value))
                            Next
                        End If

                        If message.contentMetadata IsNot Nothing Then
                            For Each oMsgContentMetadata In message.contentMetadata
                                ' The content size is turned into text by MakeText so it fits the
                                ' shared text type.
                                oResultItem.Sizes.Add(New clBafini18nText(oMsgContentMetadata.language.ToString, True, MakeText(oMsgContentMetadata.size)))
                            Next
                        End If

                        If message.attachmentMetadata IsNot Nothing Then
                            For Each oMsgAttachmentMetadata In message.attachmentMetadata
                                oResultItem.Attachments.Add(New clBafinAttachments(oMsgAttachmentMetadata.language.ToString, True, oMsgAttachmentMetadata.name, oMsgAttachmentMetadata.type, oMsgAttachmentMetadata.size))
                            Next
                        End If

                        If message.descriptions IsNot Nothing Then
                            For Each oMsgDescription In message.descriptions
                                oResultItem.Descriptions.Add(New clBafinDescription(oMsgDescription.language.ToString, True, oMsgDescription.category, oMsgDescription.specialisedProcedure, oMsgDescription.entitySubjectToNotification, oMsgDescription.reportingChannel))
                            Next
                        End If

                        oResult.Add(oResultItem)
                    Next

                End If
            End If
        End If
        Return oResult

    End Function

    ''' <summary>
    ''' AIFMD user name in the form account id, "#", client id. Example: "abc" and "123" give
    ''' "abc#123". The inbox and protocol services use the plain account id instead.
    ''' </summary>
    Private Function GetUserNameToken() As String
        Return mstrUsername & "#" & mstrClientId
    End Function

    ''' <summary>
    ''' Basic authentication over HTTPS with five-minute send and receive timeouts, portal
    ''' credentials, and the shared inspector.
    ''' </summary>
    Private Function GetBafinInboxClient() As bafin.inbox.MvpPostfach_extClient
        Dim result As New bafin.inbox.MvpPostfach_extClient
        Dim oBinding As BasicHttpBinding = result.Endpoint.Binding

        oBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
        ' Only the inbox binding sets the security mode explicitly; the other two keep the mode
        ' from their generated endpoint configuration.
        oBinding.Security.Mode = BasicHttpSecurityMode.Transport
        oBinding.SendTimeout = New TimeSpan(0, 5, 0)
        oBinding.ReceiveTimeout = New TimeSpan(0, 5, 0)
        SetUrlAndProxy(result.Endpoint, INBOX_URL)
        SetAuthPortal(result.ClientCredentials)
        result.Endpoint.EndpointBehaviors.Add(moSoapInspector)

        Return result

    End Function


    Private Function GetBafinProtokollClient() As bafin.protokoll.SucheMvpProtokoll_extClient
        ' Uses the named generated endpoint configuration, then replaces its address with
        ' PROTOCOL_URL.
        Dim result As New bafin.protokoll.SucheMvpProtokoll_extClient(bafin.protokoll.SucheMvpProtokoll_extClient.EndpointConfiguration.SucheMvpProtokoll_extPort)
        Dim oBinding As BasicHttpBinding = result.Endpoint.Binding

        oBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
        oBinding.SendTimeout = New TimeSpan(0, 5, 0)
        oBinding.ReceiveTimeout = New TimeSpan(0, 5, 0)
        SetUrlAndProxy(result.Endpoint, PROTOCOL_URL)
        SetAuthPortal(result.ClientCredentials)
        result.Endpoint.EndpointBehaviors.Add(moSoapInspector)

        Return result

    End Function

    Private Function GetBafinAifmdClient() As bafin.aifmd.MVP_aifmdClient
        ' Same setup as the protocol client but with token credentials and a URL that depends on
        ' mbUseTestSystem.
        Dim result As New bafin.aifmd.MVP_aifmdClient(bafin.aifmd.MVP_aifmdClient.EndpointConfiguration.MVP_aifmdPort)
        Dim oBinding As BasicHttpBinding = result.Endpoint.Binding

        oBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
        oBinding.SendTimeout = New TimeSpan(0, 5, 0)
        oBinding.ReceiveTimeout = New TimeSpan(0, 5, 0)
        ' The choice is made once here; both addresses use the same host and port and differ only
        ' in the service path.
        SetUrlAndProxy(result.Endpoint, If(mbUseTestSystem, AIFMD_URL_TEST_SYSTEM, AIFMD_URL_PROD_SYSTEM))
        SetAuthToken(result.ClientCredentials)
        result.Endpoint.EndpointBehaviors.Add(moSoapInspector)
        Return result

    End Function


    ''' <summary>
    ''' The proxy is chosen for the real destination URL before the endpoint address is replaced
    ''' with it.
    ''' </summary>
    Private Sub SetUrlAndProxy(oEndpoint As ServiceModel.Description.ServiceEndpoint, strUrl As String)
        SetProxy(oEndpoint.Binding, New Uri(strUrl))
        oEndpoint.Address = New EndpointAddress(New Uri(strUrl))
    End Sub

    ''' <summary>
    ''' All the overloads convert their arguments and end in the Binding-and-Uri overload, which
    ''' does the work.
    ''' </summary>
    Public Sub SetProxy(oEndpoint As ServiceModel.Description.ServiceEndpoint, strForDestination As String)
        SetProxy(oEndpoint.Binding, New Uri(strForDestination))
    End Sub

    Public Sub SetProxy(oBinding As ServiceModel.Channels.Binding, strForDestination As String)
        SetProxy(oBinding, New Uri(strForDestination))
    End Sub

    Public Sub SetProxy(oEndpoint As ServiceModel.Description.ServiceEndpoint, oDestinationUri As Uri)
        SetProxy(oEndpoint.Binding, oDestinationUri)
    End Sub

    ''' <summary>
    ''' The binding must be an HTTP binding, which holds for the BasicHttpBinding of all three
    ''' clients.
    ''' </summary>
    Public Sub SetProxy(oBinding As ServiceModel.Channels.Binding, oDestinationUri As Uri)
        Dim oHttpBinding = TryCast(oBinding, ServiceModel.HttpBindingBase)
        Dim oProxy As Uri = mdEService.GetProxy(oDestinationUri).GetProxy(oDestinationUri)
        ' Following the usual proxy convention, a returned Uri equal to the destination means no
        ' specific proxy, and the binding falls back to the system default proxy. Any other Uri is
        ' set as an explicit proxy.
        If oProxy <> oDestinationUri Then
            oHttpBinding.UseDefaultWebProxy = False

            oHttpBinding.ProxyAddress = oProxy
        Else
            oHttpBinding.UseDefaultWebProxy = True
        End If
    End Sub

    ''' <summary>
    ''' Inbox and protocol services log in with the plain account id.
    ''' </summary>
    Private Sub SetAuthPortal(oCredentials As ServiceModel.Description.ClientCredentials)
        oCredentials.UserName.UserName = mstrUsername
        oCredentials.UserName.Password = mstrPassword
    End Sub

    ''' <summary>
    ''' The AIFMD service logs in with the combined token from GetUserNameToken and the same
    ''' password.
    ''' </summary>
    Private Sub SetAuthToken(oCredentials As ServiceModel.Description.ClientCredentials)
        oCredentials.UserName.UserName = GetUserNameToken()
        oCredentials.UserName.Password = mstrPassword
    End Sub


    ''' <summary>
    ''' The password goes to the inspector before any client exists, so masking applies from the
    ''' first request. Each Get…Client call adds the same inspector behavior to its endpoint.
    ''' </summary>
    Private Sub InitClients()
        moSoapInspector.PasswordToReplace = mstrPassword
        moBafinAifmdClient = GetBafinAifmdClient()
        moBafinInboxClient = GetBafinInboxClient()
        moBafinProtocolClient = GetBafinProtokollClient()

    End Sub

    ''' <summary>
    ''' Only clients in the Opened state are closed; clients that are still Created or are Faulted
    ''' are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If moBafinAifmdClient IsNot Nothing Then
            If moBafinAifmdClient.State = ServiceModel.CommunicationState.Opened Then moBafinAifmdClient.Close()
        End If

        If moBafinInboxClient IsNot Nothing Then
            If moBafinInboxClient.State = ServiceModel.CommunicationState.Opened Then moBafinInboxClient.Close()
        End If

        If moBafinProtocolClient IsNot Nothing Then
            If moBafinProtocolClient.State = ServiceModel.CommunicationState.Opened Then moBafinProtocolClient.Close()
        End If

        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Searches feedback for a single report id by wrapping it in a one-element array.
    ''' </summary>
    Private Async Function GetRueckMeldung_IntAsync(nMeldungsId As Integer) As Task(Of bafin.protokoll.sucheMvpRueckmeldungResponse)
        Return Await GetRueckMeldungen_IntAsync({nMeldungsId})
    End Function


    ''' <summary>
    ''' The scope is created inside the worker delegate so that OperationContext.Current refers to
    ''' this channel when the header is added and the call is started. The header carries the plain
    ''' account id, not the AIFMD token.
    ''' </summary>
    Private Async Function GetRueckMeldungen_IntAsync(arrReportingIds As Integer()) As Task(Of bafin.protokoll.sucheMvpRueckmeldungResponse)
        Return Await Task.Run(Of bafin.protokoll.sucheMvpRueckmeldungResponse)(
            Async Function()

                ' The security header applies only to calls made while this scope is current.
                Dim oOperationContextScope As New OperationContextScope(moBafinProtocolClient.InnerChannel)

                OperationContext.Current.OutgoingMessageHeaders.Add(New SecurityHeader(mstrUsername, mstrPassword))
                Return Await moBafinProtocolClient.sucheMvpRueckmeldungAsync(arrReportingIds)

            End Function
        )

    End Function

    ''' <summary>
    ''' Each nullable filter is copied together with its Specified flag, so unset filters are left
    ''' out of the serialized request. Enum filters are parsed by name and string arrays are passed
    ''' through as they are.
    ''' </summary>
    Private Async Function GetInbox_IntAsync(dFrom As Date?,
                                    dUntil As Date?,
                                    messageValidFrom As Date?,
                                    messageValidUntil As Date?,
                                    bRead As Boolean?,
                                    arrCategories As String(),
                                    arrReportingTypes As String(),
                                    arrBafinIDs As String(),
                                    arrMessageIds As String(),
                                    arrUnits As String(),
                                    arrReportingChannels As String()) As Task(Of bafin.inbox.searchMessageMetadataResponse)

        Dim oMessageFilter = New bafin.inbox.searchMessageMetadataFilterType()

        If dFrom.HasValue Then
            oMessageFilter.messageDateFrom = dFrom.Value
            oMessageFilter.messageDateFromSpecified = True
        End If

        If dUntil.HasValue Then
            oMessageFilter.messageDateTo = dUntil.Value
            oMessageFilter.messageDateToSpecified = True
        End If

        If messageValidFrom.HasValue Then
            oMessageFilter.validUntilFrom = messageValidFrom.Value
            oMessageFilter.validUntilFromSpecified = True
        End If

        If messageValidUntil.HasValue Then
            oMessageFilter.validUntilTo = messageValidUntil.Value
            oMessageFilter.validUntilToSpecified = True
        End If

        ' Only True sets the read filter; False and Nothing both leave it out of the request.
        If bRead = True Then
            oMessageFilter.read = bRead.Value
            oMessageFilter.readSpecified = True
        End If

        If arrCategories IsNot Nothing Then
            Dim oCategories As New List(Of bafin.inbox.categoryIdType)
            ' Enum.Parse is case-sensitive here and throws ArgumentException on an unknown name,
            ' which aborts the search before anything is sent.
            For Each strCategory In arrCategories
                oCategories.Add(CType([Enum].Parse(GetType(bafin.inbox.categoryIdType), strCategory), bafin.inbox.categoryIdType))
            Next
            oMessageFilter.categoryId = oCategories.ToArray
        End If

        If arrReportingTypes IsNot Nothing Then
            Dim oReportingTypes As New List(Of bafin.inbox.specialisedProcedureIdType)
            For Each strReportingType In arrReportingTypes
                oReportingTypes.Add(CType([Enum].Parse(GetType(bafin.inbox.specialisedProcedureIdType), strReportingType), bafin.inbox.specialisedProcedureIdType))
            Next
            oMessageFilter.specialisedProcedureId = oReportingTypes.ToArray
        End If

        ' These string arrays go through unchanged, so Nothing omits the filter and an empty array
        ' sends an empty list.
        oMessageFilter.entitySubjectToNotificationId = arrBafinIDs
        oMessageFilter.messageId = arrMessageIds
        oMessageFilter.unit = arrUnits

        If arrReportingChannels IsNot Nothing Then
            Dim oReportingChannels As New List(Of bafin.inbox.reportingChannelIdType)
            For Each strReportingChannel In arrReportingChannels
                oReportingChannels.Add(CType([Enum].Parse(GetType(bafin.inbox.reportingChannelIdType), strReportingChannel), bafin.inbox.reportingChannelIdType))
            Next
            oMessageFilter.reportingChannelId = oReportingChannels.ToArray
        End If

        Return Await Task.Run(Of bafin.inbox.searchMessageMetadataResponse)(
            Async Function()

                Dim oOperationContextScope As New OperationContextScope(moBafinInboxClient.InnerChannel)
                OperationContext.Current.OutgoingMessageHeaders.Add(New SecurityHeader(mstrUsername, mstrPassword))

                Return Await moBafinInboxClient.searchMessageMetadataAsync(oMessageFilter)

            End Function
        )

    End Function

    ''' <summary>
    ''' Builds the protocol search criteria the same way as the inbox filter, then sends only the
    ''' criteria object.
    ''' </summary>
    Private Async Function GetProtokoll_IntAsync(dReportingTimeFrom As Date?,
                                    dReportingTimeUntil As Date?,
                                    arrReportingIds As Integer?(),
                                    arrReportingTypes As String(),
                                    arrLiabilityProviderIds As String(),
                                    arrSubMissionIds As String(),
                                    arrStatus As String(),
                                    arrReportingChannels As String(),
                                    arrFileNamePatterns As String(),
                                    arrCustomerReferencePatterns As String()) As Task(Of bafin.protokoll.sucheMvpProtokollResponse)

        Dim req As New bafin.protokoll.sucheMvpProtokollRequest
        req.suchkriterien = New bafin.protokoll.mvpProtokollSuchkriterien()

        If dReportingTimeFrom.HasValue Then
            req.suchkriterien.meldezeitpunktVon = New Date?(dReportingTimeFrom.Value)
            req.suchkriterien.meldezeitpunktVonSpecified = True
        End If

        If dReportingTimeUntil.HasValue Then
            req.suchkriterien.meldezeitpunktBis = New Date?(dReportingTimeUntil.Value)
            req.suchkriterien.meldezeitpunktBisSpecified = True
        End If

        ' The nullable id array is passed through unchanged.
        req.suchkriterien.meldungId = arrReportingIds

        If arrReportingTypes IsNot Nothing Then
            Dim oReportingTypes As New List(Of bafin.protokoll.verfahrenIdType?)
            For Each strReportingType In arrReportingTypes
                oReportingTypes.Add(CType([Enum].Parse(GetType(bafin.protokoll.verfahrenIdType), strReportingType), bafin.protokoll.verfahrenIdType))
            Next
            req.suchkriterien.verfahrenId = oReportingTypes.ToArray
        End If

        req.suchkriterien.haftungsgeberId = arrLiabilityProviderIds

        ' Submission, status and channel filters are set only for non-empty arrays, while
        ' reporting types are set for any non-Nothing array, so an empty reporting-type array
        ' sends an empty list.
        If arrSubMissionIds IsNot Nothing AndAlso arrSubMissionIds.Length > 0 Then
            Dim oReportingTypes As New List(Of bafin.protokoll.einreichungIdType?)
            For Each strReportingType In arrSubMissionIds
                oReportingTypes.Add(CType([Enum].Parse(GetType(bafin.protokoll.einreichungIdType), strReportingType), bafin.protokoll.einreichungIdType))
            Next
            req.suchkriterien.einreichungId = oReportingTypes.ToArray
        End If

        If arrStatus IsNot Nothing AndAlso arrStatus.Length > 0 Then
            Dim oReportingTypes As New List(Of bafin.protokoll.statusIdType?)
            For Each strReportingType In arrStatus
                oReportingTypes.Add(CType([Enum].Parse(GetType(bafin.protokoll.statusIdType), strReportingType), bafin.protokoll.statusIdType))
            Next
            req.suchkriterien.statusId = oReportingTypes.ToArray
        End If

        If arrReportingChannels IsNot Nothing AndAlso arrReportingChannels.Length > 0 Then
            Dim oReportingTypes As New List(Of bafin.protokoll.meldewegIdType?)
            For Each strReportingType In arrReportingChannels
                oReportingTypes.Add(CType([Enum].Parse(GetType(bafin.protokoll.meldewegIdType), strReportingType), bafin.protokoll.meldewegIdType))
            Next
            req.suchkriterien.meldewegId = oReportingTypes.ToArray
        End If

        req.suchkriterien.dateiname = arrFileNamePatterns
        req.suchkriterien.kundenreferenz = arrCustomerReferencePatterns

        ' Only req.suchkriterien is sent; the request wrapper just holds it while it is being
        ' built.
        Return Await Task.Run(Of bafin.protokoll.sucheMvpProtokollResponse)(
            Async Function()

                Dim oOperationContextScope As New OperationContextScope(moBafinProtocolClient.InnerChannel)
                OperationContext.Current.OutgoingMessageHeaders.Add(New SecurityHeader(mstrUsername, mstrPassword))

                Return Await moBafinProtocolClient.sucheMvpProtokollAsync(req.suchkriterien)

            End Function
        )
    End Function

    ''' <summary>
    ''' Only the file name goes into the request type. The customer reference and the file bytes are
    ''' separate arguments of the service call, and the header uses the user name token.
    ''' </summary>
    Private Async Function UploadAIFMReport_IntAsync(strFileName As String, strCustomerReference As String, arrFileData As Byte()) As Task(Of bafin.aifmd.submitAIFMResponse)

        If Not strFileName.StartsWith("AIFM_") Then Throw New MimevelException("Filename must start with AIFM_")
        Dim dInType As New bafin.aifmd.aifmdAifmInType()
        dInType.dateiname = strFileName

        Return Await Task.Run(Of bafin.aifmd.submitAIFMResponse)(
            Async Function()

                ' The AIFMD header uses the combined token, which matches the token credentials
                ' set in GetBafinAifmdClient.
                Dim oOperationContextScope As New OperationContextScope(moBafinAifmdClient.InnerChannel)
                OperationContext.Current.OutgoingMessageHeaders.Add(New SecurityHeader(GetUserNameToken(), mstrPassword))

                Return Await moBafinAifmdClient.submitAIFMAsync(dInType, strCustomerReference, arrFileData)

            End Function
        )

    End Function

    ''' <summary>
    ''' Same flow as UploadAIFMReport_IntAsync but with the "AIF_" prefix, the AIF request type and
    ''' the submitAIF operation.
    ''' </summary>
    Private Async Function UploadAIFReport_IntAsync(strFileName As String, strCustomerReference As String, arrFileData As Byte()) As Task(Of bafin.aifmd.submitAIFResponse)

        If Not strFileName.StartsWith("AIF_") Then Throw New MimevelException("Filename must start with AIF_")
        Dim dInType As New bafin.aifmd.aifmdAifInType()
        dInType.dateiname = strFileName

        Return Await Task.Run(Of bafin.aifmd.submitAIFResponse)(
            Async Function()

                Dim oOperationContextScope As New OperationContextScope(moBafinAifmdClient.InnerChannel)
                OperationContext.Current.OutgoingMessageHeaders.Add(New SecurityHeader(GetUserNameToken(), mstrPassword))

                Return Await moBafinAifmdClient.submitAIFAsync(dInType, strCustomerReference, arrFileData)

            End Function
        )

    End Function

End Class
