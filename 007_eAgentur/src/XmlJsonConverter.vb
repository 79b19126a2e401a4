' Converts configuration values between XML and JSON text in both directions, choosing how to do
' so from a configuration name that matches one of the constants below. For most names, a fixed
' root type, extra known types and root element are given to GetCachedXmlSerializer, and the value
' is then run through that serializer and Json.NET. Blank XML becomes a JSON template of empty
' values rather than an error. Names without their own Case use the type argument directly. The
' two e-letter provider names are converted as plain XML and JSON trees. Both directions return
' Nothing when any exception is raised.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Formatting = Newtonsoft.Json.Formatting
Imports eAgentur.clSettings
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports eAgentur.clBafinAPI
Imports eAgentur.clKiStAMManager
Imports eAgentur.clBbkAccountConfiguration

Public Class XmlJsonConverter

    ''' <summary>
    ''' These constants are the values expected in the name argument of both converters; each one
    ''' steers the Select Case to a fixed serializer setup, and a name with no matching Case falls
    ''' through to the Case Else path, which uses the type argument instead.
    ''' </summary>
    Public Const SMTPSettings As String = "SMTPSettings"
    Public Const WebServerSettings As String = "WebServerSettings"

    Public Const BafinAccountConfiguration As String = "BafinAccountConfiguration"
    Public Const KiStAMAccountConfiguration As String = "KiStAMAccountConfiguration"
    Public Const ElsterAccountConfiguration As String = "ElsterAccountConfiguration"
    Public Const BbkInvVAccountConfiguration As String = "BbkInvVAccountConfiguration"
    Public Const AdditionalDataConfiguration As String = "AdditionalDataConfiguration"
    Public Const BbkAWZELAccountConfiguration As String = "BbkAWZELAccountConfiguration"
    Public Const BbkAUSWIAccountConfiguration As String = "BbkAUSWIAccountConfiguration"
    Public Const BbkAWSAccountConfiguration As String = "BbkAWSAccountConfiguration"
    Public Const MimevelOnlineAPI As String = "MimevelOnlineAPIConfiguration"
    Public Const EBriefProviderAdditionalSettings As String = "EBriefProviderAdditionalSettings"
    Public Const EBriefProviderAccount As String = "EBriefProviderAccount"

    ''' <summary>
    ''' The type argument is used only in Case Else; every other Case fixes its own type. Known
    ''' cases either return early or fall through to the shared deserialize at the end of the Try
    ''' block, so a Case that sets serializer but returns nothing itself relies on that shared step.
    ''' </summary>
    Public Shared Function XmlToJson(ByVal type As Type, ByVal xml As String, ByVal name As String) As String
        ' CleanBOM turns Nothing into String.Empty, so later calls such as xml.TrimStart() never
        ' receive Nothing, and leading invisible characters are stripped before the XML parser
        ' sees the text.
        xml = CleanBOM(xml)

        Try
            Dim serializer As XmlSerializer = Nothing
            Select Case name
                Case KiStAMAccountConfiguration
                    ' Root element "config" and the issuer type as an extra type let nested issuer
                    ' entries deserialize; non-blank XML for this name falls through to the shared
                    ' deserialize, so its JSON has no wrapper property.
                    serializer = GetCachedXmlSerializer(
                        GetType(clElmaAccountConfiguration),
                        Nothing,
                        {GetType(clElmaAccountConfiguration.clElmaIssuerAccountConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )
                    ' Blank input yields a template instead of an error: every string is empty,
                    ' flags are False, the submit type is ELMA5_SFTP, and one issuer entry is
                    ' present whose nested account repeats the same defaults. An editor receiving
                    ' this JSON therefore sees the full structure, including the issuer list.
                    If String.IsNullOrWhiteSpace(xml) Then
                        Dim config As New clElmaAccountConfiguration()
                        config.KiStAvDL_AccountID = ""
                        config.KiStAvDL_BZStNr = ""
                        config.KiStAvDL_Zulassungsnummer = ""
                        config.KiStAvDL_Zulassungsname = ""
                        config.KiStAvDL_CertPemFile = ""
                        config.KiStAvDL_PemFilePassword = ""
                        config.KiStAvDL_UseTestSystem = False
                        config.KiStAvDL_Elma5UseElsterLogin = False
                        config.Zugangsart = enSubmitType.ELMA5_SFTP
                        config.SeparateRequestForEachCompany = False
                        config.IssuerAccounts = {New clElmaAccountConfiguration.clElmaIssuerAccountConfiguration() With {
                                                                                                                          .Account = New clElmaAccountConfiguration() With {
                                                                                                                            .KiStAvDL_AccountID = "",
                                                                                                                            .KiStAvDL_BZStNr = "",
                                                                                                                            .KiStAvDL_Zulassungsnummer = "",
                                                                                                                            .KiStAvDL_Zulassungsname = "",
                                                                                                                            .KiStAvDL_CertPemFile = "",
                                                                                                                            .KiStAvDL_PemFilePassword = "",
                                                                                                                            .KiStAvDL_UseTestSystem = False,
                                                                                                                            .KiStAvDL_Elma5UseElsterLogin = False,
                                                                                                                            .Zugangsart = enSubmitType.ELMA5_SFTP,
                                                                                                                            .SeparateRequestForEachCompany = False
                                                                                                                }, .IssuerId = "", .IssuerName = ""}}

                        Return JsonConvert.SerializeObject(config, Formatting.Indented)
                    End If

                Case SMTPSettings
                    serializer = GetCachedXmlSerializer(
                        GetType(clSMTPSettings),
                        Nothing,
                        {GetType(clSMTPSetting)},
                        New XmlRootAttribute(SMTPSettings),
                        Nothing,
                        Nothing
                    )
                    ' The SMTP template holds exactly one entry marked Default = True, with all
                    ' text fields empty; non-blank XML falls through to the shared deserialize
                    ' with root element SMTPSettings.
                    If String.IsNullOrWhiteSpace(xml) Then
                        Dim config As New clSMTPSettings()
                        config.SMTPSettings = {New clSMTPSetting() With {
                                                                            .Name = "",
                                                                            .From = "",
                                                                            .Server = "",
                                                                            .Username = "",
                                                                            .Password = "",
                                                                            .ErrorsAddress = "",
                                                                            .Default = True
                                                                            }
                                                }
                        Return JsonConvert.SerializeObject(config, Formatting.Indented)
                    End If
                Case WebServerSettings
                    ' The root type is a list, so the XML root "websettings" holds the setting
                    ' elements directly. Both branches below wrap the list as {"websettings":
                    ' [...]}, which is the property JsonToXml reads back.
                    serializer = GetCachedXmlSerializer(
                        GetType(List(Of clWebSetting)),
                        Nothing,
                        {GetType(clWebSetting), GetType(clWebSettingParam)},
                        New XmlRootAttribute("websettings"),
                        Nothing,
                        Nothing
                    )

                    If String.IsNullOrWhiteSpace(xml) Then
                        ' The template is one setting with empty name and category and an empty
                        ' parameter array, not Nothing, so the JSON shows an empty list rather
                        ' than null.
                        Dim dummy = {New clWebSetting() With {
                                           .Name = "",
                                           .Category = "",
                                           .arrSettings = Array.Empty(Of clWebSettingParam)()
                                           }
                                                }

                        Return JsonConvert.SerializeObject(New With {.websettings = dummy}, Formatting.Indented)
                    End If

                    Using reader As New StringReader(xml)
                        ' DirectCast assumes the serializer returns a List(Of clWebSetting);
                        ' returning here skips the shared deserialize at the end of the Try block.
                        Return JsonConvert.SerializeObject(New With {.websettings = DirectCast(serializer.Deserialize(reader), List(Of clWebSetting))}, Formatting.Indented)
                    End Using
                Case BafinAccountConfiguration
                    ' Bafin output is wrapped as {"config": ...} in both branches, unlike Elma,
                    ' Elster and Bbk, and JsonToXml for this name looks for that "config"
                    ' property.
                    serializer = GetCachedXmlSerializer(
                        GetType(clBafinAccountConfiguration),
                        Nothing,
                        {GetType(clBafinAccountConfiguration.clBafinAccountIssuerConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )

                    If String.IsNullOrWhiteSpace(xml) Then
                        Dim config As New clBafinAccountConfiguration()
                        config.Bafin_AccountID = ""
                        config.Bafin_XMLPasswort = ""
                        config.Bafin_HaftungsgeberId = ""
                        ' Like the Elma template, the issuer entry carries a nested account with
                        ' the same empty fields, so the JSON shows both levels.
                        config.IssuerAccounts = {New clBafinAccountConfiguration.clBafinAccountIssuerConfiguration() _
                            With {.IssuerId = "", .Account = New clBafinAccountConfiguration() With {
                                                .Bafin_AccountID = "",
                                                .Bafin_XMLPasswort = "",
                                                .Bafin_HaftungsgeberId = ""
                                                 }
                                                 }}


                        Return JsonConvert.SerializeObject(New With {.config = config}, Formatting.Indented)
                    End If

                    Using reader As New StringReader(xml)
                        Return JsonConvert.SerializeObject(New With {.config = serializer.Deserialize(reader)}, Formatting.Indented)
                    End Using
                Case ElsterAccountConfiguration
                    ' Elster has no wrapper; blank input gives a template with an empty PIN, an
                    ' empty certificate file and one empty issuer, and non-blank input falls
                    ' through to the shared deserialize.
                    serializer = GetCachedXmlSerializer(
                        GetType(clElsterAccountConfiguration),
                        Nothing,
                        {GetType(clElsterIssuerAccountConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )

                    If String.IsNullOrWhiteSpace(xml) Then
                        Dim config As New clElsterAccountConfiguration()
                        config.ElsterPin = ""
                        config.CertFile = ""
                        config.IssuerAccounts = {New clElsterIssuerAccountConfiguration() With {.IssuerId = "", .Account = New clElsterAccountConfiguration() With {
                                                 .ElsterPin = "",
                                                 .CertFile = ""
                                                 }}}

                        Return JsonConvert.SerializeObject(config, Formatting.Indented)
                    End If
                ' These four names share one account type and root element, so they produce
                ' identical JSON shapes and differ only in where the caller stores them.
                Case BbkInvVAccountConfiguration,
                     BbkAUSWIAccountConfiguration,
                     BbkAWSAccountConfiguration,
                     BbkAWZELAccountConfiguration
                    serializer = GetCachedXmlSerializer(
                        GetType(clBbkAccountConfiguration),
                        Nothing,
                        {GetType(clBbkAccountIssuerConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )

                    If String.IsNullOrWhiteSpace(xml) Then
                        Dim config As New clBbkAccountConfiguration()
                        config.Bbk_AccountID = ""
                        config.Bbk_XMLPasswort = ""
                        config.IssuerAccounts = {New clBbkAccountIssuerConfiguration() With {.IssuerId = "", .Account = New clBbkAccountConfiguration() With {
                                                 .Bbk_AccountID = "",
                                                 .Bbk_XMLPasswort = ""
                                                 }}}

                        Return JsonConvert.SerializeObject(config, Formatting.Indented)
                    End If
                Case AdditionalDataConfiguration
                    ' Two extra types are registered because definitions contain definition items.
                    ' Only blank input returns early here; real XML falls through to the shared
                    ' deserialize of the clAdditionalDataDefinitions object.
                    serializer = GetCachedXmlSerializer(
                        GetType(clAdditionalDataConfiguration.clAdditionalDataDefinitions),
                        Nothing,
                        {GetType(clAdditionalDataConfiguration.clAdditionalDataDefinition),
                        GetType(clAdditionalDataConfiguration.clAdditionalDataDefinitionItem)},
                        New XmlRootAttribute("AdditionalDataDefinitions"),
                        Nothing,
                        Nothing
                    )

                    If String.IsNullOrWhiteSpace(xml) Then
                        ' The template list holds one definition with one item, with Sort = 1 and
                        ' all flags False. It is returned under the property name
                        ' AdditionalDataDefinition, which is the property JsonToXml reads.
                        Dim dummy = New List(Of clAdditionalDataConfiguration.clAdditionalDataDefinition)() From {
                            New clAdditionalDataConfiguration.clAdditionalDataDefinition() With {
                            .Name = "",
                            .Entity = "",
                            .Items = New List(Of clAdditionalDataConfiguration.clAdditionalDataDefinitionItem)() From {
                                New clAdditionalDataConfiguration.clAdditionalDataDefinitionItem() With {.FieldID = "",
                                                                                                .PropertyName = "",
                                                                                                .Enabled = False,
                                                                                                .ReadOnly = False,
                                                                                                .Sort = 1,
                                                                                                .ListTag = "",
                                                                                                .MultiSelect = False,
                                                                                                .UnselectEnabled = False,
                                                                                                .Format = ""
                                                                                                }
                            }
                            }
                        }

                        Return JsonConvert.SerializeObject(New With {.AdditionalDataDefinition = dummy}, Formatting.Indented)
                    End If
                ' These names bypass typed serialization: content that starts with "<" is treated
                ' as XML, and anything else is returned unchanged, so JSON already stored under
                ' these names is handed back as is. Blank input returns String.Empty here, because
                ' CleanBOM never returns Nothing.
                Case EBriefProviderAdditionalSettings,
                     EBriefProviderAccount
                    If xml.TrimStart().StartsWith("<"c) Then
                        Dim doc As New XmlDocument()
                        doc.LoadXml(xml)
                        ' SerializeXmlNode keeps the root element name as the top property, for
                        ' example <a><b>1</b></a> becomes {"a":{"b":"1"}}. JsonToXml relies on
                        ' this to rebuild the root element.
                        Return JsonConvert.SerializeXmlNode(doc, Formatting.None)
                    End If
                    Return xml
                Case Else
                    ' This serializer is built fresh from the caller's type on each call instead
                    ' of being obtained from GetCachedXmlSerializer.
                    serializer = New XmlSerializer(type)

                    If String.IsNullOrWhiteSpace(xml) Then
                        ' Blank XML becomes the JSON of a new instance made by
                        ' Activator.CreateInstance, which needs a public parameterless constructor
                        ' on type; without one the call throws and Nothing is returned.
                        Return JsonConvert.SerializeObject(Activator.CreateInstance(type), Formatting.Indented)
                    End If

            End Select


            ' This is the shared step for the Elma, SMTP, Elster, Bbk, additional data and Case
            ' Else paths; the output is indented JSON of whatever object the chosen serializer
            ' returns.
            Using reader As New StringReader(xml)
                Return JsonConvert.SerializeObject(serializer.Deserialize(reader), Formatting.Indented)
            End Using
        Catch ex As Exception
            ' Malformed XML, a root element that does not match, or any other failure ends here:
            ' the exception goes to SilentlyIgnoreException and the caller only sees Nothing, so
            ' it cannot tell a failure apart from a missing value.
            SilentlyIgnoreException(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This mirrors XmlToJson: each named Case builds the object that matches the JSON shape
    ''' XmlToJson produces, then all typed cases share one writer at the end. The output is indented
    ''' XML with no declaration and no namespace attributes.
    ''' </summary>
    Public Shared Function JsonToXml(ByVal type As Type, ByVal json As String, ByVal name As String) As String

        ' Unlike XmlToJson, blank input gives Nothing rather than a template, even for the
        ' e-letter names.
        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        Try
            Dim obj As Object = Nothing
            Dim serializer As XmlSerializer = Nothing

            Select Case name
                Case KiStAMAccountConfiguration
                    ' Elma, SMTP, Elster and Bbk JSON is read as the bare object, matching the
                    ' unwrapped JSON that XmlToJson returns for them.
                    obj = JsonConvert.DeserializeObject(Of clElmaAccountConfiguration)(json)
                    serializer = GetCachedXmlSerializer(
                    GetType(clElmaAccountConfiguration),
                    Nothing,
                    {GetType(clElmaAccountConfiguration.clElmaIssuerAccountConfiguration)},
                    New XmlRootAttribute("config"),
                    Nothing,
                    Nothing
                     )
                Case SMTPSettings
                    obj = JsonConvert.DeserializeObject(Of clSMTPSettings)(json)
                    serializer = GetCachedXmlSerializer(
                        GetType(clSMTPSettings),
                        Nothing,
                        {GetType(clSMTPSetting)},
                        New XmlRootAttribute(SMTPSettings),
                        Nothing,
                        Nothing
                    )
                Case WebServerSettings

                    ' JObject.Parse throws on JSON that is not an object, which the Catch turns
                    ' into Nothing. A missing "websettings" property returns Nothing without an
                    ' exception.
                    Dim root = JObject.Parse(json)("websettings")
                    If root Is Nothing Then Return Nothing

                    Dim settings As List(Of clWebSetting)
                    ' Both a list and a single object are accepted. {"websettings": {...}} is
                    ' wrapped into a one-element list, so the XML always has the list root.
                    If root.Type = JTokenType.Array Then
                        settings = root.ToObject(Of List(Of clWebSetting))()
                    Else
                        settings = New List(Of clWebSetting) From {
                            root.ToObject(Of clWebSetting)()
                        }
                    End If
                    obj = settings

                    serializer = GetCachedXmlSerializer(
                        GetType(List(Of clWebSetting)),
                        Nothing,
                        {GetType(clWebSettingParam), GetType(clWebSetting)},
                        New XmlRootAttribute("websettings"),
                        Nothing,
                        Nothing
                    )
                Case BafinAccountConfiguration
                    ' Bafin JSON must carry the "config" wrapper written by XmlToJson; a bare
                    ' account object has no such property and yields Nothing.
                    Dim root = JObject.Parse(json)("config")
                    If root Is Nothing Then Return Nothing

                    obj = root.ToObject(Of clBafinAccountConfiguration)()

                    serializer = GetCachedXmlSerializer(
                        GetType(clBafinAccountConfiguration),
                        Nothing,
                        {GetType(clBafinAccountConfiguration.clBafinAccountIssuerConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )
                Case ElsterAccountConfiguration
                    obj = JsonConvert.DeserializeObject(Of clElsterAccountConfiguration)(json)
                    serializer = GetCachedXmlSerializer(
                        GetType(clElsterAccountConfiguration),
                        Nothing,
                        {GetType(clElsterIssuerAccountConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )
                Case BbkInvVAccountConfiguration,
                     BbkAUSWIAccountConfiguration,
                     BbkAWSAccountConfiguration,
                     BbkAWZELAccountConfiguration
                    ' All four Bbk names use the same type, so JSON from any of them can be
                    ' written back under any other Bbk name.
                    obj = JsonConvert.DeserializeObject(Of clBbkAccountConfiguration)(json)
                    serializer = GetCachedXmlSerializer(
                        GetType(clBbkAccountConfiguration),
                        Nothing,
                        {GetType(clBbkAccountIssuerConfiguration)},
                        New XmlRootAttribute("config"),
                        Nothing,
                        Nothing
                    )
                Case AdditionalDataConfiguration

                    ' The property name must match the one used in the blank template. If the
                    ' value is not a JSON array, ToObject throws and Nothing is returned.
                    Dim root = JObject.Parse(json)("AdditionalDataDefinition")
                    If root Is Nothing Then Return Nothing

                    ' The list is placed back into the wrapping definitions object, so the
                    ' serializer writes the AdditionalDataDefinitions root element.
                    obj = New clAdditionalDataConfiguration.clAdditionalDataDefinitions() With {
                        .AdditionalDataDefinition = root.ToObject(Of List(Of clAdditionalDataConfiguration.clAdditionalDataDefinition))
                    }

                    serializer = GetCachedXmlSerializer(
                        GetType(clAdditionalDataConfiguration.clAdditionalDataDefinitions),
                        Nothing,
                        {GetType(clAdditionalDataConfiguration.clAdditionalDataDefinition),
                        GetType(clAdditionalDataConfiguration.clAdditionalDataDefinitionItem)},
                        New XmlRootAttribute("AdditionalDataDefinitions"),
                        Nothing,
                        Nothing
                    )
                Case EBriefProviderAdditionalSettings,
                     EBriefProviderAccount
                    ' Text that does not start with "{" is returned unchanged, which matches
                    ' XmlToJson passing through content that is not XML.
                    If json.TrimStart().StartsWith("{"c) Then
                        ' Only the first property is used, and its name becomes the root element.
                        ' For an empty object, First is Nothing, so root.Value throws and the
                        ' Catch returns Nothing.
                        Dim root As JProperty = DirectCast(JObject.Parse(json).First, JProperty)
                        ' For example, {"a":{"b":"1"}} gives name "a" and value {"b":"1"}, which
                        ' becomes <a><b>1</b></a>. This output is a single line, not indented.
                        Return JsonConvert.DeserializeXmlNode(root.Value.ToString, root.Name).OuterXml
                    End If
                    Return json
                Case Else
                    ' The JSON is deserialized into the runtime type given by the caller, the same
                    ' type the new XmlSerializer below writes.
                    obj = JsonConvert.DeserializeObject(json, type)
                    serializer = New XmlSerializer(type)
            End Select

            Using sw As New StringWriter()
                Dim xmlWriterSettings As New XmlWriterSettings()
                ' No XML declaration is written, so the result starts directly with the root
                ' element.
                xmlWriterSettings.OmitXmlDeclaration = True
                xmlWriterSettings.Indent = True ' Prettify XML

                Using xmlWriter As XmlWriter = XmlWriter.Create(sw, xmlWriterSettings)
                    Dim namespaces As New XmlSerializerNamespaces()
                    ' Mapping the empty prefix to the empty namespace stops XmlSerializer from
                    ' adding the xmlns:xsi and xmlns:xsd attributes to the root element.
                    namespaces.Add(String.Empty, String.Empty)

                    serializer.Serialize(xmlWriter, obj, namespaces)
                End Using

                ' ToString is called only after the inner Using has disposed the XmlWriter, which
                ' flushes its buffered output into sw; reading sw inside that block could return
                ' incomplete XML.
                Return sw.ToString()
            End Using
        Catch ex As Exception
            ' As in XmlToJson, any failure in parsing, mapping or writing is passed to
            ' SilentlyIgnoreException and surfaces only as Nothing.
            SilentlyIgnoreException(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' XmlToJson calls this before any parsing. Nothing and "" both come back as String.Empty, so
    ''' callers can chain string methods on the result without a null check.
    ''' </summary>
    Public Shared Function CleanBOM(ByVal s As String) As String

        If Not String.IsNullOrEmpty(s) Then

            ' Only leading characters are removed: the byte order mark U+FEFF, the zero-width
            ' space, non-joiner and joiner, the left-to-right and right-to-left marks, and the
            ' no-break space. For example, ChrW(&HFEFF) & "<config/>" becomes "<config/>".
            ' Trailing copies and ordinary spaces are kept.
            s = s.TrimStart({ChrW(&HFEFF), ChrW(&H200B), ChrW(&H200C), ChrW(&H200D), ChrW(&H200E), ChrW(&H200F), ChrW(&HA0)})

            Return s
        Else
            Return String.Empty
        End If

    End Function

End Class
