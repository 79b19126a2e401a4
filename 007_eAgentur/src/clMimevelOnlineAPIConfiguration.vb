' Holds the online API configuration as a tree of nested settings objects, each created with
' built-in defaults, and converts it to and from Windows-1252 XML through one cached
' XmlSerializer. FromXML deserializes the text, falls back to a fresh default instance when the
' text is empty or cannot be parsed, and then always runs CheckReportDefinitions. That check
' appends an empty entry for every default-report enum member that has no entry yet, and it
' reconciles the custom and printable report arrays with two lookup lists. CheckFormDefinitions
' does the same for default forms, but only through CheckDefinitions, which FromXML does not call.
' The Add helpers grow arrays with ReDim Preserve, so the arrays they touch must not be Nothing.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Root configuration object. Every settings property starts as a new instance, so a
''' default-constructed object, such as the fallback in FromXML, is complete without any XML.
''' </summary>
<Serializable()>
<XmlTypeAttribute(TypeName:="MimevelOnlineAPIConfiguration")>
<JsonObject(Title:="MimevelOnlineAPIConfiguration")>
Public Class clMimevelOnlineAPIConfiguration

#Region "Constants"

    ''' <summary>
    ''' Names of the lookup lists read by CheckReportDefinitions. Their entry keys become
    ''' CustomReports and PrintableReports entries.
    ''' </summary>
    Friend Const XPECTOONLINEAPI_CUSTOMREPORTS_LOOKUPLIST As String = "mimevelOnlineAPICustomReports"
    Friend Const XPECTOONLINEAPI_PRINTABLEREPORTS_LOOKUPLIST As String = "mimevelOnlineAPIPrintableReports"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Each initializer runs in the constructor, so the XmlSerializer starts from these defaults
    ''' and replaces only the parts that the XML provides.
    ''' </summary>
    Public Property PasswordPolicy As clPasswordPolicy = New clPasswordPolicy

    Public Property LoginSettings As clLoginSettings = New clLoginSettings

    Public Property LoginTokens As clLoginTokenSettings = New clLoginTokenSettings

    Public Property FileUpload As clFileUploadSettings = New clFileUploadSettings

    Public Property FrontendPaths As clUrlPathSettings = New clUrlPathSettings

    Public Property Reports As clReportSettings = New clReportSettings

    Public Property Forms As clFormSettings = New clFormSettings

    Public Property Defaults As clDefaultSettings = New clDefaultSettings

    Public Property Registration As clRegistration = New clRegistration

    Public Property Processes As clProcessSettings = New clProcessSettings

    Public Property PreferredServiceProvider As clPreferredServiceProvider = New clPreferredServiceProvider

    Public Property CmsSettings As clCmsSettings = New clCmsSettings

    Public Property ProductSettings As clProductSettings = New clProductSettings

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs the report check first and then the form check. Neither depends on the other's result.
    ''' </summary>
    Friend Sub CheckDefinitions()
        CheckReportDefinitions()
        CheckFormDefinitions()
    End Sub

    ''' <summary>
    ''' Makes Reports agree with the enum and the lookup lists. Default reports are only ever added
    ''' here, never removed; custom and printable reports are added and pruned. This needs
    ''' Reports.DefaultReports to be non-Nothing, because ToList is called on it.
    ''' </summary>
    Friend Sub CheckReportDefinitions()
        ' GetValues also yields members marked Obsolete, and keys are compared by the member name.
        ' For example, the built-in DefaultReports list has no ACTIVATION_CONFIRMATION, so that
        ' entry is appended here with an empty Value.
        For Each report As enMimevelOnlineDefaultReports In [Enum].GetValues(GetType(enMimevelOnlineDefaultReports))
            If Reports.DefaultReports.ToList().Find(Function(oReport As clReportSettings.clDefaultReport)
                                                        Return oReport IsNot Nothing AndAlso oReport.Key = report.ToString()
                                                    End Function) Is Nothing Then
                AddDefaultReport(report.ToString())
            End If
        Next

        ' Without the lookup source, the method returns after the default-report pass and leaves
        ' CustomReports and PrintableReports exactly as they were, including Nothing.
        If LookupList Is Nothing Then
            mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Warning, "clMimevelOnlineAPIConfiguration.CheckReportDefinitions", "mdGlobals.LookupList() is Nothing. Can't load CustomReports", "")
            Return
        End If

        ' GetList may return Nothing. Code below treats that as an empty list in the add loop but
        ' not in the prune step.
        Dim lstCustomReport = LookupList.GetList(XPECTOONLINEAPI_CUSTOMREPORTS_LOOKUPLIST, False, "")
        ' Replacing Nothing with an empty array is required before the add loop, because
        ' AddCustomReport reads the array's Length.
        If Reports.CustomReports Is Nothing Then
            Reports.CustomReports = Array.Empty(Of clReportSettings.clCustomReport)()
        End If
        ' Each lookup key that has no entry yet is appended with an empty Value. Keys already
        ' present keep their configured Value.
        If lstCustomReport IsNot Nothing Then
            For Each entry As clLookupList.clLookupEntry In lstCustomReport
                If (Reports.CustomReports.ToList().Find(Function(oReport As clReportSettings.clCustomReport) As Boolean
                                                            Return oReport IsNot Nothing AndAlso oReport.Key = entry.Key
                                                        End Function)) Is Nothing Then
                    AddCustomReport(entry.Key)
                End If
            Next
        End If
        ' Pruning runs on a List copy, and the result is written back as an array. An entry is
        ' removed only if its Value is empty and its key is missing from the lookup list.
        Dim lstReports = Reports.CustomReports.ToList()
        ' Example: the array holds A="rep1" and B="", and the lookup list holds only C. C is added
        ' with "" above, B is removed here, and A stays because it has a Value. If lstCustomReport
        ' is Nothing, the ?. makes the test Nothing Is Nothing, which is True, so every entry with
        ' an empty Value is dropped.
        lstReports.RemoveAll(Function(oReport As clReportSettings.clCustomReport)
                                 If mdTools.IsEmpty(oReport.Value) Then
                                     Return lstCustomReport?.Find(Function(oEntry As clLookupList.clLookupEntry)
                                                                      Return oEntry.Key.Equals(oReport.Key)
                                                                  End Function) Is Nothing
                                 Else
                                     Return False
                                 End If
                             End Function)
        Reports.CustomReports = lstReports.ToArray()

        ' Printable reports follow the same add-then-prune sequence as custom reports, using the
        ' second lookup list.
        Dim lstCustomReportPrint = LookupList.GetList(XPECTOONLINEAPI_PRINTABLEREPORTS_LOOKUPLIST, False, "")
        If Reports.PrintableReports Is Nothing Then
            Reports.PrintableReports = Array.Empty(Of clReportSettings.clCustomReport)()
        End If
        If lstCustomReportPrint IsNot Nothing Then
            For Each entry As clLookupList.clLookupEntry In lstCustomReportPrint
                If (Reports.PrintableReports.ToList().Find(Function(oReport As clReportSettings.clCustomReport) As Boolean
                                                               Return oReport IsNot Nothing AndAlso oReport.Key = entry.Key
                                                           End Function)) Is Nothing Then
                    AddPrintableReport(entry.Key)
                End If
            Next
        End If
        ' Same rule as for custom reports, written as a single AndAlso expression. With a Nothing
        ' lookup list, every entry with an empty Value is removed.
        Dim lstPrintableReports = Reports.PrintableReports.ToList()
        lstPrintableReports.RemoveAll(Function(oReport As clReportSettings.clCustomReport)
                                          Return mdTools.IsEmpty(oReport.Value) AndAlso lstCustomReportPrint?.Find(Function(oEntry As clLookupList.clLookupEntry)
                                                                                                                       Return oEntry.Key.Equals(oReport.Key)
                                                                                                                   End Function) Is Nothing
                                      End Function)
        Reports.PrintableReports = lstPrintableReports.ToArray()

    End Sub

    ''' <summary>
    ''' Adds an empty entry for each enum member that has no DefaultForms entry. Because
    ''' PRODUCT_DETAILS and PRODUCT_LISTITEM are not in the built-in list, they are appended here
    ''' with an empty Value.
    ''' </summary>
    Friend Sub CheckFormDefinitions()
        ' Matching uses the enum member name, so renaming a member leaves the old configured key
        ' unmatched and appends a new empty one.
        For Each form As enMimevelOnlineDefaultForms In [Enum].GetValues(GetType(enMimevelOnlineDefaultForms))
            If Forms.DefaultForms.ToList().Find(Function(oForm As clFormSettings.clDefaultForm)
                                                    Return oForm IsNot Nothing AndAlso oForm.Key = form.ToString()
                                                End Function) Is Nothing Then
                AddDefaultForm(form.ToString())
            End If
        Next
    End Sub

    ''' <summary>
    ''' ReDim Preserve with the current Length as the upper bound adds exactly one slot. For
    ''' example, length 11 becomes 12, and the new entry goes to index 11. Each call reallocates and
    ''' copies the array.
    ''' </summary>
    Private Sub AddDefaultReport(strReport As String)
        ' Throws if DefaultReports is Nothing. Callers check only for missing keys, not for a
        ' missing array.
        ReDim Preserve Reports.DefaultReports(Reports.DefaultReports.Length)
        Reports.DefaultReports(Reports.DefaultReports.Length - 1) = New clReportSettings.clDefaultReport(strReport, "")
    End Sub

    ''' <summary>
    ''' Relies on CheckReportDefinitions having already replaced a Nothing CustomReports with an
    ''' empty array.
    ''' </summary>
    Private Sub AddCustomReport(strReport As String)
        ReDim Preserve Reports.CustomReports(Reports.CustomReports.Length)
        Reports.CustomReports(Reports.CustomReports.Length - 1) = New clReportSettings.clCustomReport(strReport, "")
    End Sub

    ''' <summary>
    ''' Same one-slot growth as AddCustomReport. PrintableReports must already be non-Nothing.
    ''' </summary>
    Private Sub AddPrintableReport(strReport As String)
        ReDim Preserve Reports.PrintableReports(Reports.PrintableReports.Length)
        Reports.PrintableReports(Reports.PrintableReports.Length - 1) = New clReportSettings.clCustomReport(strReport, "")
    End Sub

    ''' <summary>
    ''' Grows DefaultForms by one slot, the same way as AddDefaultReport.
    ''' </summary>
    Private Sub AddDefaultForm(strForm As String)
        ReDim Preserve Forms.DefaultForms(Forms.DefaultForms.Length)
        Forms.DefaultForms(Forms.DefaultForms.Length - 1) = New clFormSettings.clDefaultForm(strForm, "")
    End Sub

    ''' <summary>
    ''' Finds the entry whose Key equals the enum member name. It returns Nothing when no entry
    ''' matches, and "" for an entry added by CheckReportDefinitions.
    ''' </summary>
    Public Function GetDefaultReport(enReport As enMimevelOnlineDefaultReports) As String
        Return Me.Reports.DefaultReports.ToList().Find(Function(report As clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport) report.Key = enReport.ToString())?.Value
    End Function

    ''' <summary>
    ''' Lookup for forms. Returns Nothing when the key is absent.
    ''' </summary>
    Public Function GetDefaultForm(enForm As enMimevelOnlineDefaultForms) As String
        Return Me.Forms.DefaultForms.ToList().Find(Function(form As clMimevelOnlineAPIConfiguration.clFormSettings.clDefaultForm) form.Key = enForm.ToString())?.Value
    End Function

    ''' <summary>
    ''' Serializes into a memory buffer and decodes the bytes back to a string with the same code
    ''' page, so the text matches the encoding named in the declaration.
    ''' </summary>
    Public Shared Function ToXML(oConfig As clMimevelOnlineAPIConfiguration) As String
        Dim result As String
        Dim oWriterSettings As XmlWriterSettings

        oWriterSettings = New XmlWriterSettings
        ' Code page 1252 must be available to Encoding.GetEncoding. On .NET Core and later, that
        ' requires the code-pages encoding provider to be registered.
        oWriterSettings.Encoding = System.Text.Encoding.GetEncoding(1252)
        oWriterSettings.Indent = True

        Using oMemStream As IO.MemoryStream = New IO.MemoryStream

            Using oWriter As XmlWriter = XmlWriter.Create(oMemStream, oWriterSettings)
                Dim [nameSpace] As XmlSerializerNamespaces = New XmlSerializerNamespaces

                ' Mapping the empty prefix to the empty namespace stops the serializer from
                ' writing the xsi and xsd namespace declarations on the root.
                [nameSpace].Add("", "")

                ' Writes the declaration by hand so that it carries standalone="yes" and names the
                ' same encoding as oWriterSettings.
                oWriter.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""Windows-1252"" standalone=""yes""")

                ' Uses the shared serializer, which sets the root element name to
                ' MimevelOnlineAPIConfiguration.
                GetSerializer().Serialize(oWriter, oConfig, [nameSpace])

                ' The buffer is read while the writer is still open, so it holds only the bytes
                ' already flushed to the stream at this point.
                result = oWriterSettings.Encoding.GetString(oMemStream.ToArray())
            End Using

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Never returns Nothing. Empty input, or XML that the serializer rejects, yields a default
    ''' instance. Exceptions other than InvalidOperationException propagate.
    ''' </summary>
    Public Shared Function FromXML(strXML As String) As clMimevelOnlineAPIConfiguration
        Dim oSerializer As XmlSerializer
        Dim result As clMimevelOnlineAPIConfiguration

        oSerializer = GetSerializer()

        result = Nothing
        ' XmlSerializer reports malformed or mismatched XML as InvalidOperationException. That is
        ' logged here, and result stays Nothing.
        Try
            If mdTools.IsNotEmpty(strXML) Then
                result = CType(oSerializer.Deserialize(New mdTools.clXmlStringReader(strXML)), clMimevelOnlineAPIConfiguration)
            End If
        Catch oEx As InvalidOperationException
            mdLogger.LogException("Set MimevelOnlineAPIConfiguration", oEx)
        End Try

        ' This covers both empty input and a failed parse, so the caller always gets a usable
        ' object.
        If result Is Nothing Then
            mdLogger.LogInfo("clMimevelOnlineAPIConfiguration.FromXML", "MimevelOnlineAPIConfiguration xml resulted in an empty oConfig -> using default", Nothing)
            result = New clMimevelOnlineAPIConfiguration
        End If

        ' Runs on both parsed and default objects, so missing default reports are appended and the
        ' custom and printable lists are reconciled before the object is returned. Forms are not
        ' checked here.
        result.CheckReportDefinitions()

        Return result
    End Function

    ''' <summary>
    ''' The serializer is built once and reused. The constructor overload that takes extra types and
    ''' a root attribute is not cached by the framework, so building one per call would generate a
    ''' new serialization assembly each time.
    ''' </summary>
    Private Shared Function GetSerializer() As XmlSerializer
        ' VB initializes a Static local once, with thread-safe initialization. The extra types
        ' list every nested settings class.
        Static oSerializer As XmlSerializer = New XmlSerializer(GetType(clMimevelOnlineAPIConfiguration),
                                                                Nothing,
                                                                New Type() {GetType(clMimevelOnlineAPIConfiguration.clPasswordPolicy),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clLoginSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clLoginTokenSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clFileUploadSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clUrlPathSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clReportSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clFormSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clDefaultSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clRegistration),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clProcessSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clPreferredServiceProvider),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clCmsSettings),
                                                                            GetType(clMimevelOnlineAPIConfiguration.clProductSettings)
                                                                            }, New XmlRootAttribute("MimevelOnlineAPIConfiguration"), Nothing)

        Return oSerializer
    End Function

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' ToString of these members is used as the DefaultForms key, and each Description matches the
    ''' member name.
    ''' </summary>
    Public Enum enMimevelOnlineDefaultForms
        <DescriptionAttribute("LOGIN")> LOGIN
        <DescriptionAttribute("TWOFA_TOTP")> TWOFA_TOTP
        <DescriptionAttribute("TWOFA_WEBAUTHN")> TWOFA_WEBAUTHN
        <DescriptionAttribute("USERNAME_CHANGE_SUCCESS")> USERNAME_CHANGE_SUCCESS
        <DescriptionAttribute("PASSWORD_RESET_REQUEST")> PASSWORD_RESET_REQUEST
        <DescriptionAttribute("PASSWORD_RESET_REQUEST_SUCCESS")> PASSWORD_RESET_REQUEST_SUCCESS
        <DescriptionAttribute("PASSWORD_RESET_SUBMIT")> PASSWORD_RESET_SUBMIT
        ''' <summary>
        ''' Obsolete members are still returned by Enum.GetValues, so CheckFormDefinitions still
        ''' adds keys for them.
        ''' </summary>
        <Obsolete> <DescriptionAttribute("PRODUCT_DETAILS")> PRODUCT_DETAILS
        <Obsolete> <DescriptionAttribute("PRODUCT_LISTITEM")> PRODUCT_LISTITEM
    End Enum

    ''' <summary>
    ''' Member names are the DefaultReports keys. CheckReportDefinitions guarantees an entry for
    ''' each member.
    ''' </summary>
    Public Enum enMimevelOnlineDefaultReports
        <DescriptionAttribute("REGISTRATION_VERIFICATION")> REGISTRATION_VERIFICATION
        <DescriptionAttribute("FORGOT_PASSWORD")> FORGOT_PASSWORD
        <DescriptionAttribute("REGISTRATION_CONFIRMATION")> REGISTRATION_CONFIRMATION
        <DescriptionAttribute("CHANGE_USERNAME")> CHANGE_USERNAME
        <DescriptionAttribute("USERNAME_CHANGED")> USERNAME_CHANGED
        <DescriptionAttribute("SEND_NEW_PASSWORD")> SEND_NEW_PASSWORD
        <DescriptionAttribute("PASSWORD_CHANGED")> PASSWORD_CHANGED
        <DescriptionAttribute("ACTIVATION_VERIFICATION")> ACTIVATION_VERIFICATION
        <DescriptionAttribute("ACTIVATION_CONFIRMATION")> ACTIVATION_CONFIRMATION
        <DescriptionAttribute("IDENTIFICATION_LEGAL_ENTITY")> IDENTIFICATION_LEGAL_ENTITY
        <DescriptionAttribute("ACCOUNT_TEMPORARILY_LOCKED")> ACCOUNT_TEMPORARILY_LOCKED
        <DescriptionAttribute("TWO_FACTOR_LOCKED")> TWO_FACTOR_LOCKED

    End Enum

#End Region

    ''' <summary>
    ''' Process names used for registration and activation. Version is written as an XML attribute.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="Registration")>
    <JsonObject(Title:="Registration")>
    Public Class clRegistration
        Public Property RegistrationProcessName As String = "XForm_Registration_General"

        Public Property ActivationProcessName As String = "XForm_Activation_General"

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String
    End Class

    ''' <summary>
    ''' Holds the process name for contract withdrawal.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="Processes")>
    <JsonObject(Title:="Processes")>
    Public Class clProcessSettings
        Public Property ContractWithdrawalProcessName As String = "XForm_Contract_Withdrawal"

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String
    End Class

    ''' <summary>
    ''' Password rules. GetActivePasswordPolicies turns them into regex descriptors.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="PasswordPolicy")>
    <JsonObject(Title:="PasswordPolicy")>
    Public Class clPasswordPolicy

        ''' <summary>
        ''' A value of 0 or below turns off the length rule in GetActivePasswordPolicies.
        ''' </summary>
        Public Property PasswordMinLength As Integer = 8

        Public Property PasswordMustContainLowerCase As Boolean = True

        Public Property PasswordMustContainUpperCase As Boolean = True

        Public Property PasswordMustContainNumber As Boolean = True

        Public Property PasswordMustContainSymbol As Boolean = True

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String

        ''' <summary>
        ''' Builds one descriptor per enabled rule, in a fixed order: length, lower case, upper
        ''' case, number, symbol. With every default enabled, the result has five entries, and the
        ''' first has the pattern ".{8}" and Value 8.
        ''' </summary>
        Public Function GetActivePasswordPolicies() As List(Of clPasswordPolicyDefinition)
            Dim result As New List(Of clPasswordPolicyDefinition)
            Dim length As Integer = Me.PasswordMinLength

            ' The length pattern is built from the number itself, so 12 gives ".{12}". It is
            ' unanchored, which means it matches any run of that many characters.
            If length > 0 Then
                ' Value carries the number itself, so it can be shown with the translation.
                result.Add(New clPasswordPolicyDefinition("PasswordMinLength", ".{" & length & "}", "PasswordPolicy_MinLength", length))
            End If

            If Me.PasswordMustContainLowerCase Then
                result.Add(New clPasswordPolicyDefinition("PasswordMustContainLowerCase", "[a-z]", "PasswordPolicy_LowerCase", True))
            End If

            If Me.PasswordMustContainUpperCase Then
                result.Add(New clPasswordPolicyDefinition("PasswordMustContainUpperCase", "[A-Z]", "PasswordPolicy_UpperCase", True))
            End If

            If Me.PasswordMustContainNumber Then
                result.Add(New clPasswordPolicyDefinition("PasswordMustContainNumber", "[0-9]", "PasswordPolicy_Number", True))
            End If

            If Me.PasswordMustContainSymbol Then
                ' In the VB literal, "\\n" is kept as two characters, and the regex engine reads
                ' them as a literal backslash inside the class.
                result.Add(New clPasswordPolicyDefinition("PasswordMustContainSymbol", "[^a-zA-Z0-9\\n]", "PasswordPolicy_Symbol", True))
            End If

            Return result
        End Function


        ''' <summary>
        ''' Plain descriptor with no behaviour. Value holds the length for the length rule and True
        ''' for the flag rules.
        ''' </summary>
        Public Class clPasswordPolicyDefinition
            Public Property Name As String
            Public Property Regex As String
            Public Property TranslationKey As String
            Public Property Value As Object

            Public Sub New(strName As String, strRegex As String, strTranslationKey As String, oValue As Object)
                Me.Name = strName
                Me.Regex = strRegex
                Me.TranslationKey = strTranslationKey
                Me.Value = oValue
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Settings for failed logins and devices. The second and third values are in seconds, as their
    ''' names state.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="LoginSettings")>
    <JsonObject(Title:="LoginSettings")>
    Public Class clLoginSettings
        ''' <summary>
        ''' Number of failed attempts allowed before the login delay applies.
        ''' </summary>
        Public Property LoginDelayedAfterFailedAttempts As Integer = 3

        Public Property FailedAttemptPenaltySecondsPerTry As Integer = 30

        ''' <summary>
        ''' 900 seconds is 15 minutes.
        ''' </summary>
        Public Property MaxFailedAttemptLogoutSeconds As Integer = 900

        Public Property DeviceManagementActive As Boolean = True

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String
    End Class

    <Serializable()>
    <XmlTypeAttribute(TypeName:="LoginTokens")>
    <JsonObject(Title:="LoginTokens")>
    Public Class clLoginTokenSettings
        ''' <summary>
        ''' 600 and 60 * 60 = 3600. Read as seconds, these are 10 minutes and one hour.
        ''' </summary>
        Public Property TokenLifespanAccessDefault As Integer = 600

        ''' <summary>
        ''' The refresh lifespan is six times the access lifespan.
        ''' </summary>
        Public Property TokenLifespanRefreshDefault As Integer = 60 * 60

        Public Property TokenLifespanConfirmationMail As Integer = 10 * 60

        ''' <summary>
        ''' 30 * 24 * 60 * 60 evaluates to 2,592,000, which is 30 days when counted in seconds.
        ''' </summary>
        Public Property TokenLifespanStayLoggedIn As Integer = 30 * 24 * 60 * 60

        Public Property TokenLoginNameIsUniqueForAllTargetTables As Boolean = True

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String

    End Class

    ''' <summary>
    ''' Path fragments for frontend links. Each starts with a slash.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="FrontendPaths")>
    <JsonObject(Title:="FrontendPaths")>
    Public Class clUrlPathSettings
        Public Property FrontendAPIUrlSuffix As String = "/api/mimevel"

        Public Property FrontendActivationUrl As String = "/activate/verify"

        Public Property FrontendRegistrationUrl As String = "/register/verify"

        Public Property FrontendForgotPasswordUrl As String = "/reset-password"

        Public Property FrontendChangeUsernameUrl As String = "/change-username"

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String
    End Class

    ''' <summary>
    ''' Limits for profile-image uploads.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="FileUpload")>
    <JsonObject(Title:="FileUpload")>
    Public Class clFileUploadSettings
        ''' <summary>
        ''' Each extension is serialized as its own Type element inside the array element.
        ''' </summary>
        <XmlArrayItem(ElementName:="Type")>
        <Newtonsoft.Json.JsonProperty("Type")>
        Public Property AllowedProfileImageTypes As String() = New String() {"png", "jpg", "jpeg", "gif"}

        ''' <summary>
        ''' 51200 is 50 × 1024.
        ''' </summary>
        Public Property MaximumUserProfileImageUploadSize As Integer = 51200

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String

    End Class

    ''' <summary>
    ''' Report name mappings. Both XmlElement arrays are written without a wrapper element, as
    ''' repeated elements named after the property.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="Reports")>
    <JsonObject(Title:="Reports")>
    Public Class clReportSettings

        ''' <summary>
        ''' Built-in mappings from enum name to report name. An XML file that lists DefaultReports
        ''' replaces this list, and CheckReportDefinitions then restores any missing keys with empty
        ''' values.
        ''' </summary>
        <XmlElement(ElementName:="DefaultReports")>
        <Newtonsoft.Json.JsonProperty("DefaultReports")>
        Public Property DefaultReports As clDefaultReport() = New clDefaultReport() {
                New clDefaultReport(enMimevelOnlineDefaultReports.ACTIVATION_VERIFICATION.ToString(), "Complete_Activation"),
                New clDefaultReport(enMimevelOnlineDefaultReports.REGISTRATION_VERIFICATION.ToString(), "Complete_Registration"),
                New clDefaultReport(enMimevelOnlineDefaultReports.FORGOT_PASSWORD.ToString(), "Forgot_Password"),
                New clDefaultReport(enMimevelOnlineDefaultReports.REGISTRATION_CONFIRMATION.ToString(), "Complete_Registration_Confirmation"),
                New clDefaultReport(enMimevelOnlineDefaultReports.CHANGE_USERNAME.ToString(), "Change_Username"),
                New clDefaultReport(enMimevelOnlineDefaultReports.USERNAME_CHANGED.ToString(), "Username_Changed"),
                New clDefaultReport(enMimevelOnlineDefaultReports.SEND_NEW_PASSWORD.ToString(), "Send_New_Password"),
                New clDefaultReport(enMimevelOnlineDefaultReports.PASSWORD_CHANGED.ToString(), "Password_Changed"),
                New clDefaultReport(enMimevelOnlineDefaultReports.IDENTIFICATION_LEGAL_ENTITY.ToString, "Identification_Legal_Entity"),
                New clDefaultReport(enMimevelOnlineDefaultReports.ACCOUNT_TEMPORARILY_LOCKED.ToString, "Account_Temporarily_Locked "),
                New clDefaultReport(enMimevelOnlineDefaultReports.TWO_FACTOR_LOCKED.ToString, "Two_Factor_Locked ")
                }

        ''' <summary>
        ''' Nothing until CheckReportDefinitions or the XML fills it. Entries come from the
        ''' custom-reports lookup list.
        ''' </summary>
        <XmlElement(ElementName:="CustomReports")>
        <Newtonsoft.Json.JsonProperty("CustomReports")>
        Public Property CustomReports As clCustomReport()

        <XmlElement(ElementName:="PrintableReports")>
        <Newtonsoft.Json.JsonProperty("PrintableReports")>
        Public Property PrintableReports As clCustomReport()

        ''' <summary>
        ''' A key-to-value pair, serialized as ReportKey and Report elements, with Version as an
        ''' attribute.
        ''' </summary>
        <Serializable()>
        <XmlTypeAttribute(TypeName:="DefaultReport")>
        <JsonObject(Title:="DefaultReport")>
        Public Class clDefaultReport

            ''' <summary>
            ''' The parameterless constructor is required by XmlSerializer to create instances
            ''' during deserialization.
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(strKey As String, strValue As String)
                Me.New(strKey, strValue, "")
            End Sub

            Public Sub New(strKey As String, strValue As String, strVersion As String)
                Me.Key = strKey
                Me.Value = strValue
                Me.Version = strVersion
            End Sub

            <XmlElement(ElementName:="ReportKey")>
            <Newtonsoft.Json.JsonProperty("ReportKey")>
            Public Property Key As String

            <XmlElement(ElementName:="Report")>
            <Newtonsoft.Json.JsonProperty("Report")>
            Public Property Value As String

            <XmlAttribute(AttributeName:="Version")>
            <Newtonsoft.Json.JsonProperty("Version")>
            Public Property Version As String

        End Class

        ''' <summary>
        ''' Same shape as clDefaultReport, under its own XML type name. It is used for both custom
        ''' and printable reports.
        ''' </summary>
        <Serializable()>
        <XmlTypeAttribute(TypeName:="CustomReport")>
        <JsonObject(Title:="CustomReport")>
        Public Class clCustomReport
            Inherits clDefaultReport

            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(strKey As String, strValue As String)
                MyBase.New(strKey, strValue)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Form name mappings, serialized the same way as reports.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="Forms")>
    <JsonObject(Title:="Forms")>
    Public Class clFormSettings

        ''' <summary>
        ''' Built-in keys cover only the non-obsolete enum members.
        ''' </summary>
        <XmlElement(ElementName:="DefaultForms")>
        <Newtonsoft.Json.JsonProperty("DefaultForms")>
        Public Property DefaultForms As clDefaultForm() = New clDefaultForm() {
                New clDefaultForm(enMimevelOnlineDefaultForms.LOGIN.ToString(), "XForm_Login"),
                New clDefaultForm(enMimevelOnlineDefaultForms.TWOFA_TOTP.ToString(), "XForm_Configuration_2FA_TOTP"),
                New clDefaultForm(enMimevelOnlineDefaultForms.TWOFA_WEBAUTHN.ToString(), "XForm_Configuration_2FA_WebAuthn"),
                New clDefaultForm(enMimevelOnlineDefaultForms.USERNAME_CHANGE_SUCCESS.ToString(), "XForm_Configuration_Username_Change_Success"),
                New clDefaultForm(enMimevelOnlineDefaultForms.PASSWORD_RESET_REQUEST.ToString(), "XForm_Configuration_ResetPassword_Request"),
                New clDefaultForm(enMimevelOnlineDefaultForms.PASSWORD_RESET_REQUEST_SUCCESS.ToString(), "XForm_Configuration_ResetPassword_Request_Success"),
                New clDefaultForm(enMimevelOnlineDefaultForms.PASSWORD_RESET_SUBMIT.ToString(), "XForm_Configuration_ResetPassword_Submit")
                }

        ''' <summary>
        ''' A key-to-value pair, serialized as FormKey and Form elements, with Version as an
        ''' attribute.
        ''' </summary>
        <Serializable()>
        <XmlTypeAttribute(TypeName:="DefaultForm")>
        <JsonObject(Title:="DefaultForm")>
        Public Class clDefaultForm

            Public Sub New()
            End Sub

            Public Sub New(strKey As String, strValue As String)
                Me.New(strKey, strValue, "")
            End Sub

            Public Sub New(strKey As String, strValue As String, strVersion As String)
                Me.Key = strKey
                Me.Value = strValue
                Me.Version = strVersion
            End Sub

            <XmlElement(ElementName:="FormKey")>
            <Newtonsoft.Json.JsonProperty("FormKey")>
            Public Property Key As String

            <XmlElement(ElementName:="Form")>
            <Newtonsoft.Json.JsonProperty("Form")>
            Public Property Value As String

            <XmlAttribute(AttributeName:="Version")>
            <Newtonsoft.Json.JsonProperty("Version")>
            Public Property Version As String
        End Class

        ''' <summary>
        ''' Same shape as clDefaultForm, under its own XML type name.
        ''' </summary>
        <Serializable()>
        <XmlTypeAttribute(TypeName:="CustomForm")>
        <JsonObject(Title:="CustomForm")>
        Public Class clCustomForm
            Inherits clDefaultForm

            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(strKey As String, strValue As String)
                MyBase.New(strKey, strValue)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' General defaults. Locale is a culture name string.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="Defaults")>
    <JsonObject(Title:="Defaults")>
    Public Class clDefaultSettings
        Public Property Locale As String = "de-DE"

        Public Property RightsSystemActive As Boolean = False

        ''' <summary>
        ''' This Version uses the System.Text.Json attribute. Newtonsoft falls back to the property
        ''' name, which is the same.
        ''' </summary>
        <XmlAttribute(AttributeName:="Version")>
        <JsonPropertyName("Version")>
        Public Property Version As String
    End Class

    ''' <summary>
    ''' Holds only an identification string, empty by default, with no Version attribute.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="PreferredServiceProvider")>
    <JsonObject(Title:="PreferredServiceProvider")>
    Public Class clPreferredServiceProvider
        Public Property Identification As String = ""

    End Class
    ''' <summary>
    ''' CMS options. The flag is serialized as a child element under the same name.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="CMS")>
    <JsonObject(Title:="CMS")>
    Public Class clCmsSettings
        <XmlElement(ElementName:="CheckUserCountryForCMSKey")>
        <Newtonsoft.Json.JsonProperty("CheckUserCountryForCMSKey")>
        Public Property CheckUserCountryForCMSKey As Boolean = False

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String

    End Class

    ''' <summary>
    ''' Product display options. Each value is written as an explicitly named element.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(TypeName:="Product")>
    <JsonObject(Title:="Product")>
    Public Class clProductSettings

        <XmlElement(ElementName:="ShowInvestmentProgress")>
        <Newtonsoft.Json.JsonProperty("ShowInvestmentProgress")>
        Public Property ShowInvestmentProgress As Boolean = True

        ''' <summary>
        ''' Integer threshold that defaults to 0.
        ''' </summary>
        <XmlElement(ElementName:="InvestmentProgressDisplayAfter")>
        <Newtonsoft.Json.JsonProperty("InvestmentProgressDisplayAfter")>
        Public Property InvestmentProgressDisplayAfter As Integer = 0

        <XmlAttribute(AttributeName:="Version")>
        <Newtonsoft.Json.JsonProperty("Version")>
        Public Property Version As String
    End Class
End Class
