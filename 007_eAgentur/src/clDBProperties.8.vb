Partial Public Class clDBProperties

#Region "Properties"







    <System.ComponentModel.Category("Allgemein")>
    <System.ComponentModel.Description("Script das die internen Abläufe der Software steuern kann.")>
    <WebSynchronize(False)>
    Public Property InternalCode As New clDBPropertyString("InternalCode",
        "'VB.NET" & vbCrLf &
        "Option Strict On" & vbCrLf &
        "Option Explicit On" & vbCrLf &
        vbCrLf &
        "Imports eAgentur" & vbCrLf &
        "Imports System" & vbCrLf &
        "Imports System.Collections.Generic" & vbCrLf &
        "Imports Microsoft.VisualBasic" & vbCrLf &
        "Imports System.Linq" & vbCrLf &
        vbCrLf &
        "Public Class CodeBase_InternalCode " & vbCrLf &
        vbTab & "Inherits eAgentur.mdBaseScripts.BaseInternalCode" & vbCrLf &
        vbTab & vbCrLf &
        "End Class")

    Friend WithEvents mstrDeDuplicateFilterFields As New clDBPropertyString("DeDuplicateFilterFields", "10,B0000,B0833,B0809,B0804,B0805" & vbCrLf & "50,B0000,B0870,B0809,B0804,B0805" & vbCrLf & "B2802,B2805,B2806,B2610,B2650,B26B0" & vbCrLf & "B0,B0870,B0809,B0804,B0805")
    Friend WithEvents mstrIgnoreFieldsForCloning As New clDBPropertyString(
        "IgnoreFieldsForCloning",
        "21,21401,21901,21912,21903,21904,21807,21858,21897,21859,21860,21895" & vbCrLf &
        "61,613B2,61815" & vbCrLf &
        "6I,6I69E,6I66A" & vbCrLf &
        "7C,7C002,7C003,7C005,7C801,7C802,7C817,7C820,7C67D" & vbCrLf &
        "98,98801,98802,98803,98804,98805,98806,98807,98808,98809,98810,98811,98812,98813,98814" & vbCrLf &
        "7R,7R817")




    '---------------------------------------------------------------------------------------
    ' Procedure       : _Environment
    ' Description     : defines the current environment mode
    '---------------------------------------------------------------------------------------
    Private _Environment As New clDBPropertyString("Environment", "PRODUCTION") 'has to be PRODUCTION or PREVIEW 

    '---------------------------------------------------------------------------------------
    '' Procedure       : FieldsForTranslation
    '' Description     : Holds the field IDs which have their value translated
    ''---------------------------------------------------------------------------------------
    Private ReadOnly _FieldsForTranslation_Default As String = "06800" & vbCrLf & "08801,08802" & vbCrLf & "35001" & vbCrLf & "7C001,7C007" & vbCrLf & "7G801,7G807,7G809" & vbCrLf & "8E801,8E802" & vbCrLf & "90001,90805,90806,90808" & vbCrLf & "A0801"
    Private WithEvents _FieldsForTranslation As New clDBPropertyString("FieldsForTranslation", _FieldsForTranslation_Default)


    Private _DefaultAreaUnit As New clDBPropertyString("DefaultAreaUnit", "sqm")









    Private _StandardBookingReason As New clDBPropertyString("StandardBookingReason", "")
















    Private _ActiveReportsLayoutPrinterName As New clDBPropertyString("ActiveReportsLayoutPrinterName", "<Ohne Drucker layouten>")




    'die Eigenschaft DesiredShippingTypeEMailReport hat ja keine Entsprechung als function bzw. Property. Das heisst das Reportverzeichnis wird nicht als 
    'Ziel gesetzt. Es wird lediglich das Attachment ersetzt. Wird hier keine Reportname gesetzt, so entspricht das neuen Report dem "Anschreiben" des Reports. 
    'wenn true, werden generell alle Wunschverndemails archiviert /Attachments also "noch <Datei> beigefügt" werden somit auch gesichert
    Private _DefaultDesiredShippingType As New clDBPropertyInt("DefaultDesiredShippingType", 0)

    Private _DesiredShippingTypePostalLetterPrinter As New clDBPropertyString("DesiredShippingTypePostalLetterPrinter", "Drucker: Briefversand")

    Private _DesiredShippingTypeInternalLettersPrinter As New clDBPropertyString("DesiredShippingTypeInternalLettersPrinter", "Drucker: Standarddrucker")



    ''' <summary>
    ''' In this case the position/font can be specified via this string.
    ''' Example: Position:(210,296);Angle:30;Alignment:Centered;Color:#ff0000;Font:Arial Bold,14;Text:"KOPIE"
    ''' </summary>



    ''' <summary>
    ''' Gibt an ob Fehler beim mailversand in einer Massenaktion ignoriert werden
    ''' </summary>
    ''' <remarks></remarks>

    ''' <summary>
    ''' die neue Eigenschaft legt fest, ob bei einem Fehler beim Mailversand fortgesetzt werden soll
    ''' </summary>
    ''' <remarks></remarks>

    'das neue clDBPropertyString legt fest, was beim Distributionlock passieren soll (Fehlermeldung, Lock Uebergehen)
    Private _DistributionLockAction As New clDBPropertyString("DistributionLockAction", "Error")



    Private _EBriefProvider As New clDBPropertyString("EBriefProvider", "") 'combox PON GDS
    Private _EBriefProviderAccount As New clDBPropertyString("EBriefProviderAccount", "") 'kundenname 
    Private _EBriefProviderPassword As New clDBPropertyString("EBriefProviderPassword", "") 'kundenpasswort





    Private _SEPAPaymentFormatVersion As New clDBPropertyString("SEPAPaymentFormatVersion", "PAIN_2009")






    Private _DefaultDataTableExportFormat As New clDBPropertyString("DefaultDataTableExportFormat", "CSV")
    Private _CSVLineEndings As New clDBPropertyString("CSVLineEndings", "CRLF")
    Private _ImportAssignFindContractMode As New clDBPropertyInt("ImportAssignFindContractMode", 2)
    Private _ImportAssignTransList As New clDBPropertyBoolean("ImportAssignTransList", False)
    Private _ImportAssignFeePercent As New clDBPropertyDouble("ImportAssignFeePercent", 1.5)
    Private _ImportAssignFeeFix As New clDBPropertyDouble("ImportAssignFeeFix", 30)
    Private _ImportSTAWithConsistencyCheck As New clDBPropertyBoolean("ImportSTAWithConsistencyCheck", True)
    Private _ImportSTAFromDate As New clDBPropertyInt("ImportSTAFromDate", 20150101)

    Private _SMTPSettings As New clDBPropertyString("SMTPSettings", "") '<server>;<user>;<pwd>;<sender>
    Private _AlwaysBCCTo As New clDBPropertyString("AlwaysBCCTo", "")
    Private _OutlookAllowedFromAddresses As New clDBPropertyString("OutlookAllowedFromAddresses", "")
    Private _SMSMaxBulkSize As New clDBPropertyInt("SMSMaxBulkSize", 10)

    Private _UseSpoolerToSendEMails As New clDBPropertyBoolean("UseSpoolerToSendEMails", False)
    Private _SpooledMailSendDelay As New clDBPropertyInt("SpooledMailSendDelay", 3600)


    Private ReadOnly _DefaultComboBoxLists_Default As String = "02000,02000,02800,02803,02807" & vbCrLf &
"08000,08000,08801" & vbCrLf &
"10000,10000,10930" & vbCrLf &
"12000,12800,12000" & vbCrLf &
"13000,13000,13930" & vbCrLf &
"18000,18800,18000" & vbCrLf &
"20000,20000,20629,20999,20930" & vbCrLf &
"21000,21000,21001" & vbCrLf &
"22000,22000" & vbCrLf &
"23000,23000" & vbCrLf &
"26000,26000" & vbCrLf &
"29000,29000,29999,29800" & vbCrLf &
"2A000,2A000,2A000" & vbCrLf &
"33000" & vbCrLf &
"35000,35001,35000" & vbCrLf &
"50000,50000,50930" & vbCrLf &
"52000,52000,52800" & vbCrLf &
"54000,54000,54800" & vbCrLf &
"56000,56800" & vbCrLf &
"58000,58800,58000" & vbCrLf &
"59000" & vbCrLf &
"61000,61000,61001" & vbCrLf &
"62000" & vbCrLf &
"64000,64000,64800" & vbCrLf &
"66000,66001,66002" & vbCrLf &
"67000,67001" & vbCrLf &
"6B000,6B000,6B800" & vbCrLf &
"6C000,6C000,6C800" & vbCrLf &
"6F000,6F000,6F800" & vbCrLf &
"6U000,6U000,6U800" & vbCrLf &
"74000" & vbCrLf &
"75000" & vbCrLf &
"76000" & vbCrLf &
"7C000,7C000,7C001" & vbCrLf &
"7K000,7K800,7K804,7K806" & vbCrLf &
"7L000,7L800,7L801,7L802" & vbCrLf &
"7R000,7R800,7R930" & vbCrLf &
"80000,80000,80999,80930" & vbCrLf &
"8C000,8C000,8C800" & vbCrLf &
"90000,90001" & vbCrLf &
"97000,97000,97001" & vbCrLf &
"98000,98000,98800,98801" & vbCrLf &
"9K000,9K801" & vbCrLf &
"9R000,9R800,9K802" & vbCrLf &
"A0000,A0000,A0800" & vbCrLf &
"A1000,A1000,A1801" & vbCrLf &
"B0000,B0805,B0804,B0870,B0502" & vbCrLf &
"B2000,B2930" & vbCrLf &
"H0000,H0000,H0801" & vbCrLf &
"I0000,I0000,I0800" & vbCrLf &
"I2000,I2000,I2800" & vbCrLf &
"J1000,J1000,J1813" & vbCrLf &
"L0000,L0800" & vbCrLf &
"P0000,P0800" & vbCrLf &
"P1000,P1800" & vbCrLf &
"P3000,P3800" & vbCrLf &
"Q3000,Q3800,Q3815,Q362A" & vbCrLf &
"R0000,R0800" & vbCrLf &
"R2000,R2800" & vbCrLf &
"R3000,R3800" & vbCrLf &
"R4000,R4800" & vbCrLf &
"R5000" & vbCrLf &
"R6000,R6800" & vbCrLf &
"S0000,S0800" & vbCrLf &
"S1000,S1800" & vbCrLf &
"S3000,S3800"

    Private _DefaultComboBoxLists As New clDBPropertyString("DefaultComboBoxLists", _DefaultComboBoxLists_Default)

    Private _DiscardWithoutQuestion As New clDBPropertyBoolean("DiscardWithoutQuestion", False)
    Private _MasterDetailDeleteWithoutQuestion As New clDBPropertyBoolean("MasterDetailDeleteWithoutQuestion", True)
    Private _ListChangesInSaveDialog As New clDBPropertyBoolean("ListChangesInSaveDialog", False)

    Private _TreeExpandWhenLessThanItems As New clDBPropertyInt("TreeExpandWhenLessThanItems", 100)
    Private _TreeInitialItemCount As New clDBPropertyInt("TreeInitialItemCount", 100)
    Private _MenuRecentItemsMax As New clDBPropertyInt("MenuRecentItemsMax", 20)

    Private _EnableQuickSearch As New clDBPropertyBoolean("EnableQuickSearch", True)
    Private _OptimizeSearchQueries As New clDBPropertyBoolean("OptimizeSearchQueries", False)

    Private _QuickFindCustomForm As New clDBPropertyString("QuickFindCustomForm", "")
    Private _DiacriticTolerantSearching As New clDBPropertyBoolean("DiacriticTolerantSearching", False)
    Private _SearchTextBoxTimeout As New clDBPropertyInt("SearchTextBoxTimeout", 500)

    Private _LiveSystemPrimaryColorUsage As New clDBPropertyInt("LiveSystemPrimaryColorUsage", 3)
    Private _LiveSystemPrimaryColor As New clDBPropertyString("LiveSystemPrimaryColor", "#004E81")
    Private _LiveSystemSuccessColor As New clDBPropertyString("LiveSystemSuccessColor", "")
    Private _LiveSystemErrorColor As New clDBPropertyString("LiveSystemErrorColor", "")
    Private _LiveSystemWarningColor As New clDBPropertyString("LiveSystemWarningColor", "")
    Private _LiveSystemInfoColor As New clDBPropertyString("LiveSystemInfoColor", "")
    Private _LiveChartColors As New clDBPropertyString("LiveChartColors", "")

    Private _AdditionalDataConfiguration As New clDBPropertyString("AdditionalDataConfiguration", "")
    Private _MimevelLiveAllowedDefaultLists As New clDBPropertyString("MimevelLiveAllowedDefaultLists", "lookup,Locale;form.widget")

    Private _SystemTitle As New clDBPropertyString("SystemTitle", "ContosoLive")
    Private _CustomerName As New clDBPropertyString("CustomerName", "ContosoLive")
    Private _CustomerLogoPath As New clDBPropertyString("CustomerLogoPath", "config\logo.png")
    Private _CustomerLogoPathSmall As New clDBPropertyString("CustomerLogoPathSmall", "config\logo.png")

    ''' <summary>
    '''  Gibt er ob gespeichert würde, wenn ValidationsFehler existserne
    ''' </summary>
    ''' <remarks></remarks>
    Private _ValidationErrorsPreventSave As New clDBPropertyBoolean("ValidationErrorsPreventSave", False)

    Private _ShowDBName As New clDBPropertyBoolean("ShowDBName", True)
    Private _DBAltName As New clDBPropertyString("DBAltName", "")
    Private _ShowFullUserName As New clDBPropertyBoolean("ShowFullUserName", False)

    Private _UseDefaultReportingObligationCheck As New clDBPropertyBoolean("UseDefaultReportingObligationCheck", True)

    Private _UpdatePath As New clDBPropertyPath("UpdatePath", "")
    Private _DataPath As New clDBPropertyPath("DataPath", "")
    Private _ReportPath As New clDBPropertyPath("ReportPath", "%DataPath%Reports\")
    Private _TempPath As New clDBPropertyPathTemp("TempPath")
    ''' <summary>
    ''' if the path was not configured, return the value of [DataPath]\Bank
    ''' </summary>
    ''' <remarks></remarks>
    Private _PaymentPath As New clDBPropertyPath("PaymentPath", "%DataPath%Bank\")

    ''' <summary>
    ''' if the path was not configured, return the value of [DataPath]\Belege
    ''' </summary>
    ''' <remarks></remarks>
    Private _ReceiptsPath As New clDBPropertyPath("ReceiptsPath", "%DataPath%Belege\")
    ''' <summary>
    ''' if the path was not configured, return the value of [DataPath]\CMS
    ''' </summary>
    ''' <remarks></remarks>
    Private _CMSPath As New clDBPropertyPath("CMSPath", "%DataPath%CMS\")

    Private _ExportPath As New clDBPropertyPath("ExportPath", "%DataPath%Export\")

    Private _DefaultArchiveStorage As New clDBPropertyString("DefaultArchiveStorage", "Filesystem")














    ''' <summary>
    ''' Erzeugt einfache Providers für eine einfache Ansicht der Ergebnisse.
    ''' Damit soll ermöglicht werden, die Ergebnisse auch für Kunden besser auszuwerten.
    ''' </summary>

    Private _ReminderPriorityColor As New clDBPropertyString("ReminderPriorityColor", "")



    Private _SystemChar As New clDBPropertyString("SystemChar", "A")


    Private _CommandTimeOut As New clDBPropertyInt("CommandTimeOut", 10)
    Private _ReportQueryTimeOut As New clDBPropertyInt("ReportQueryTimeOut", 10 * 60)

    Private _BingMapsKey As New clDBPropertyString("BingMapsKey", "<BING_MAPS_KEY>")
    Private _GoogleMapsKey As New clDBPropertyString("GoogleMapsKey", "<GOOGLE_MAPS_KEY>")
    Private _GeoCodingProvider As New clDBPropertyString("GeoCodingProvider", "Graphhopper")

    Private _MLMModus As New clDBPropertyBoolean("MLMModus", False)

    ' <Setting-Version-Tag>

    ' <auto-generated version identifier="clDBProperties.InstalledVersionConstants">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    Private _FrontEndVersionNET As New clDBPropertyString(VersionSettingName)
    Private _FrontEndForceDowngrade As New clDBPropertyBoolean(VersionSettingName & "_Downgrade", False) 'Dürfen Frontenden miderer Version verbunden werden als der Server

    ' </Setting-Version-Tag>

    ' <auto-generated version identifier="clDBProperties.PatchVersion">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    ' </PatchVersion-Tag>

    ' <auto-generated version identifier="clDBProperties.FieldmapVersion">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    ' </FieldmapVersion-Tag>

    Private _InjectNolockIntoQueries As New clDBPropertyBoolean("InjectNolockIntoQueries", True)

    Private _PatchVersion As New clDBPropertyString("PatchVersion", "")
    Private _PatchVersionAIF As New clDBPropertyString("PatchVersionAIF", "")
    Private _PatchVersionDB As New clDBPropertyString("PatchVersionDB", "")

    Private _PatchVersionConfigManagement As New clDBPropertyString("PatchVersionConfigManagement", "")
    Private _PatchVersionPreFieldMapUpdate As New clDBPropertyString("PatchVersionPreFieldMapUpdate", "")

    Private _FieldmapVersionIxbeRen As New clDBPropertyString("FieldmapVersionIxbeRen", "")
    Private _FieldmapVersionDalmeRia As New clDBPropertyString("FieldmapVersionDalmeRia", "")

    Private _DebugFlags As New clDBPropertyString("DebugFlags", "")

    Private _KiStAMAccountConfiguration As New clDBPropertyString("KiStAMAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Private _BbkInvVAccountConfiguration As New clDBPropertyString("BbkInvVAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Private _BbkAWSAccountConfiguration As New clDBPropertyString("BbkAWSAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Private _BbkAWZELAccountConfiguration As New clDBPropertyString("BbkAWZELAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Private _BbkAUSWIAccountConfiguration As New clDBPropertyString("BbkAUSWIAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Private _ElsterAccountConfiguration As New clDBPropertyString("ElsterAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Private _BafinAccountConfiguration As New clDBPropertyString("BafinAccountConfiguration", "") '<user>;<pwd>;<SecretKey>

    Private _LongRunningStatementLogging As New clDBPropertyInt("LongRunningStatementLogging", 9000) '+ Variable, Flag bei welchen lang laufende Statements wir das user Feedback geloggt wird.

    Private _ReleaseRing As New clDBPropertyInt("ReleaseRing", 10)

    ' <auto-generated version identifier="clDBProperties.TicketSystemDeviatingUID">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    Private _TicketSystemDeviatingUID As New clDBPropertyString("TicketSystemDeviatingUID", "")

    ' </TicketSystemDeviatingUID-Tag>

    Private _UILocalizationLicenseKeys As New clDBPropertyString("UILocalizationLicenseKeys", "")
    Private _InstalledModules As New clDBPropertyString("InstalledModules", "")

    ' <auto-generated version identifier="clDBProperties.RevisionCtlLastSubmitCommitCode">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    Private _RevisionCtlLastSubmitCommitCode As New clDBPropertyString("RevisionCtlLastSubmitCommitCode", "")

    ' </RevisionCtlLastSubmitCommitCode-Tag>

    Private _WebHostOverrides As New clDBPropertyString("WebHostOverrides", "webstack.contoso.example=127.0.0.1")

    Private _AccountExtendedPublicKey As New clDBPropertyString("AccountExtendedPublicKey", "")
    Private _RescueWalletAddress As New clDBPropertyString("RescueWalletAddress", "")

    Private _BLZWalletFormatAdditionalCharacters As New clDBPropertyString("BLZWalletFormatAdditionalCharacters", "")

    Private _mbXmlEncodeDatabaseFields As New clDBPropertyBoolean("XmlEncodeDatabaseFields", True, False)
    Private _mbWebUseXmlEncodedValues As New clDBPropertyBoolean("WebUseXmlEncodedValues", True, True)

    Private _AllowManualUpdate As New clDBPropertyBoolean("AllowManualUpdate", False)

    Private _ConfigIsReadOnlyInProduction As New clDBPropertyBoolean("ConfigIsReadOnlyInProduction", False, True)
    Private _A2A As New clDBPropertyBoolean("A2A", False)
    Private _FinanceProXPDatabase As New clDBPropertyString("FinanceProXPDatabase", "")

#Region "Live"

    Private _MimevelLiveServerAddress As New clDBPropertyString("MimevelLiveServerAddress", "")
    Private _MimevelLiveSyncApiKey As New clDBEncryptedPropertyString("MimevelLiveSyncApiKey", "")
    Private _MimevelLiveAdditionalCORSHeaders As New clDBPropertyString("MimevelLiveAdditionalCORSHeaders", "")

    'Live Settings
    Private _FrontdeskJwtSecretsEncrypted As New clDBEncryptedKeyPropertyString("FrontdeskJwtSecrets", "")
    Private _OpenDataJwtSecretsEncrypted As New clDBEncryptedKeyPropertyString("OpenDataJwtSecrets", "")
    Private _BackofficeJwtSecretsEncrypted As New clDBEncryptedKeyPropertyString("BackofficeJwtSecrets", "")
    Private _OidcServerPrivateKeyEncrypted As New clDBEncryptedKeyPropertyString("OidcServerPrivateKey", "")

    Private _LiveSessionIdleCheckInterval As New clDBPropertyInt("LiveSessionIdleCheckInterval", 5)
    Private _LiveSessionIdleTimeout As New clDBPropertyInt("LiveSessionIdleTimeout", 60)

    Private _AllowedPasskeyAuthenticators As New clDBPropertyString("AllowedPasskeyAuthenticators", "")

    Private _WebServerAddress As New clDBPropertyString("WebServerAddress", "") 'WebServer Basis Addresse. Wird aktuell für Erstellung von Einladungen für Websignaturen benötigt
    Private _WebServerAddressVPPortal As New clDBPropertyString("WebServerAddressVPPortal", "")
    Private _WebServerAddressKDPortal As New clDBPropertyString("WebServerAddressKDPortal", "")
    Private _WebServerAddressMiddleware As New clDBPropertyString("WebServerAddressMiddleware", "")

    Private _AdditionalAllowedSSLCerts As New clDBPropertyString("AdditionalAllowedSSLCerts", "")

    Private _AllowedTLSVersions As New clDBPropertyInt("AllowedTLSVersions", 0)

    Private _TrustedIngressProxies As New clDBPropertyString("TrustedIngressProxies", "")

    Private _WebServerKDPortalResetPasswordRequestReport As New clDBPropertyString("WebServerKDPortalResetPasswordRequestReport", "")
    Private _WebServerKDPortalResetPasswordSendReport As New clDBPropertyString("WebServerKDPortalResetPasswordSendReport", "")

    Private _WebServerVPPortalResetPasswordRequestReport As New clDBPropertyString("WebServerVPPortalResetPasswordRequestReport", "")
    Private _WebServerVPPortalResetPasswordSendReport As New clDBPropertyString("WebServerVPPortalResetPasswordSendReport", "")

    Private _PasswordStrengthPolicy As New clDBPropertyString("PasswordStrengthPolicy", "simple")
    Private _EncryptPasswords As New clDBPropertyBoolean("EncryptPasswords", True)

    Private _CustomerWebLoginField As New clDBPropertyString("CustomerWebLoginField", "")
    Private _CarerWebLoginField As New clDBPropertyString("CarerWebLoginField", "")

    Private _SendEventsToCustomerPortalInbox As New clDBPropertyBoolean("SendEventsToCustomerPortalInbox", False, False)
    Private _SendEventsToCarerPortalInbox As New clDBPropertyBoolean("SendEventsToCarerPortalInbox", False, False)

    Private _WebServerSettings As New clDBPropertyString("WebServerSettings", "")

    Private _WebServerPortalEnableRights As New clDBPropertyString("WebServerPortalEnableRights", "")

    Private _MimevelOnlineAPIConfiguration As New clDBPropertyString("MimevelOnlineAPIConfiguration", "")

    Private _ActivationCodeExcludeChars As New clDBPropertyString("ActivationCodeExcludeChars", "liI1O0")

    Private _ForeignInboxElementCreation As New clDBPropertyBoolean("ForeignInboxElementCreation", False)

#End Region 'Live

#Region "Proxy"
    Private _ProxyServer As New clDBPropertyString("ProxyServer", "")
    Private _ProxyExclusions As New clDBPropertyString("ProxyExclusions", "")
    Private _Socks5Proxy As New clDBPropertyString("Socks5Proxy", "")
    Private _Socks5ProxyPassword As New clDBEncryptedPropertyString("Socks5ProxyPassword", "")
#End Region 'Proxy

#Region "Sync"

    Private _SyncProcessThreads As New clDBPropertyInt("SyncProcessThreads", 5)

    Private _MaxHttpConnectRetries As New clDBPropertyInt("MaxHttpConnectRetries", 5)

    Private _ExportTables As New clDBPropertyString("ExportTables", "10, 18, 20, 22, 23, 29, 30, 31, 33, 35, 36, 44, 45, 50, 54, 7N, 7P, 91, 93, 9H, B0, C7")
    Private _ImportTables As New clDBPropertyString("ImportTables", "-")
    Private _MasterTables As New clDBPropertyString("MasterTables", "18, 12, 21, 24, 26, 2A, 38, 46, 52, 56, 57, 58, 60, 61, 64, 66, 67, 6B, 6C, 6D, 6E, 73, 79, 80, 98, 99, 9A, 9I")
    Private _CommonTables As New clDBPropertyString("CommonTables", "01, 02, 04, 06, 07, 08")

    Private _DownloadAdditionalOwners As New clDBPropertyString("DownloadAdditionalOwners")

    Private _UploadMaxRecords As New clDBPropertyInt("UploadMaxRecords", 1000)
    Private _UploadMaxDeletedRecords As New clDBPropertyInt("UploadMaxDeletedRecords", 100)
    Private _UploadMaxRecordsWithDocuments As New clDBPropertyInt("UploadMaxRecordsWithDocuments", 10)
    Private _UploadMaxRequestSizeWithDocuments As New clDBPropertyInt("UploadMaxRequestSizeWithDocuments", 30) 'Maximale Requestsize, um ressource hogging Fehler zu vermeiden.
    Private _UploadMaxRuns As New clDBPropertyInt("UploadMaxRuns", 1000)

    Private _DownloadMaxRecords As New clDBPropertyInt("DownloadMaxRecords", 10000)
    Private _DownloadMaxRuns As New clDBPropertyInt("DownloadMaxRuns", 1000)

    'Legt die maximal erlaubte Dateigröße für das Hochladen von SharedFiles fest (in kb).
    Private _UploadMaxDocumentSize As New clDBPropertyInt("UploadMaxDocumentSize", 2 * 1024)

    Private _ConflictSolvingStrategy As New clDBPropertyString("ConflictSolvingStrategy", "classic")
    Private _ConflictSolvingStrategyNonLogTables As New clDBPropertyString("ConflictSolvingStrategyNonLogTables", "classic")
    Private _AlwaysCompleteTable As New clDBPropertyBoolean("AlwaysCompleteTable", False)




    Private _SyncUploadLocalFileNotFoundBehaviour As New clDBPropertyString("SyncUploadLocalFileNotFoundBehaviour", "AlwaysThrowException")

    Private _SyncUploadLocalCMSFileNotFoundBehaviour As New clDBPropertyString("SyncUploadLocalCMSFileNotFoundBehaviour", "AlwaysThrowException")












#End Region 'Sync

#Region "Numberpatterns"




#End Region

#End Region 'Properties

    Public Sub New()
        InitSettingsFromDataBase()
    End Sub

End Class
