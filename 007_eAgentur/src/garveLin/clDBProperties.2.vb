Imports eAgentur
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports garveLin.parse
Imports garveLin.Net.BankTools.HBCI
Imports System.Net.Http.Json
Imports System.ComponentModel.Design
Imports garveLin.riester

Namespace Global.eAgentur
Partial Public Class clDBProperties
#Region "Member"

#Region "System"
	''' <summary>
	''' SQL-Kommando Timeout
	''' </summary>
	<Description("Timeout in Sekunden für Abfragen auf dem SQL-Server")>
	<Category("System")>
	Public Property CommandTimeOut As clDBPropertyInt
		Get
			Return _CommandTimeOut
		End Get
		Set(value As clDBPropertyInt)
			_CommandTimeOut = value
		End Set
	End Property

	''' <summary>
	''' Übergebender Parameter bei der Erstellung eines Berichtes(nur DOC).
	''' Ziel ist es den SQL Server Aufrufe für einen Bericht zu steuern.
	''' </summary>
	<Description("Timeout in Sekunden für Berichts-Abfragen auf dem SQL-Server")>
	<Category("System")>
	Public Property ReportQueryTimeOut As clDBPropertyInt
		Get
			Return _ReportQueryTimeOut
		End Get
		Set(value As clDBPropertyInt)
			_ReportQueryTimeOut = value
		End Set
	End Property



	''' <summary>
	''' Die Regeln für das Bing-Maps API müssen eingehalten werden. KEY ist auf den Servernamen bezogen.
	''' </summary>
	<Description("Schlüssel der die Benutzung der Bing Maps-Api erlaubt.")>
	<Category("System")>
	Public Property BingMapsKey As clDBPropertyString
		Get
			Return _BingMapsKey
		End Get
		Set(value As clDBPropertyString)
			_BingMapsKey = value
		End Set
	End Property

	''' <summary>
	''' Die Regeln für das Google-Maps API müssen eingehalten werden. KEY ist auf den Servernamen bezogen.
	''' </summary>
	<Description("Schlüssel der die Benutzung der Google Maps-Api erlaubt.")>
	<Category("System")>
	Public Property GoogleMapsKey As clDBPropertyString
		Get
			Return _GoogleMapsKey
		End Get
		Set(value As clDBPropertyString)
			_GoogleMapsKey = value
		End Set
	End Property

	''' <summary>
	''' Dienstleister für die Prüfung und Versorgung von Adressen
	''' </summary>
	<Description("Dienstleister für die Prüfung und Lokalisierung von Adressen. (aktuelle Möglichkeiten: Google, Graphhopper)")>
	<Category("System")>
	Property GeoCodingProvider As clDBPropertyString
		Get
			Return _GeoCodingProvider
		End Get
		Set(value As clDBPropertyString)
			_GeoCodingProvider = value
		End Set
	End Property

	''' <summary>
	''' Aktiviert den MLM-Modus
	''' </summary>
	<Description("Dieser Modus vereinheitlicht die Kunden und Vermittler wie in MLM-System typisch.")>
	<Category("System")>
	Public Property MLMModus As clDBPropertyBoolean
		Get
			Return _MLMModus
		End Get
		Set(value As clDBPropertyBoolean)
			_MLMModus = value
		End Set
	End Property

	''' <summary>
	''' Version der Datenbank
	''' </summary>
	<Description("Gibt die Versionsnummer der Datenbank an.")>
	<Category("System")>
	Public Property FrontEndVersionNET As clDBPropertyString
		Get
			Return _FrontEndVersionNET
		End Get
		Set(value As clDBPropertyString)
			_FrontEndVersionNET = value
		End Set
	End Property

	''' <summary>
	''' Falls aktiviert, wird jeder Client, der eine Version stromaufwärts(höher) als die des Updatepfades hat, wieder downgegraded, sprich neu installiert.
	''' </summary>
	<Description("Wenn gesetzt, wird jeder Client mit höherer Version als im Update-Pfad downgegraded")>
	<Category("System")>
	Public Property FrontEndForceDowngrade As clDBPropertyBoolean
		Get
			Return _FrontEndForceDowngrade
		End Get
		Set(value As clDBPropertyBoolean)
			_FrontEndForceDowngrade = value
		End Set
	End Property

	''' <summary>
	''' Steuerung die in Statements auf ReadCommited gesetzte Isolationlevel auf ReadUncommited setzt.
	''' </summary>
	<Description("Versucht im FROM-Teil der SQL Abfragen ein ""WITH (NOLOCK)"" hinter die Tabelle und den Alias über einen regulären Ausdruck zu setzen. Sollten bei Problemen mit Custom Berechneten Feldern ausgeschaltet werden.")>
	<Category("System")>
	Public Property InjectNolockIntoQueries As clDBPropertyBoolean
		Get
			Return _InjectNolockIntoQueries
		End Get
		Set(value As clDBPropertyBoolean)
			_InjectNolockIntoQueries = value
		End Set
	End Property

	''' <summary>
	''' Patch-Versionsstand des ixbeRen-Modus
	''' </summary>
	<Description("Gibt den Patch-Versionsstand des ixbeRen Datenbankschemas an.")>
	<Category("System")>
	Public Property PatchVersion As clDBPropertyString
		Get
			Return _PatchVersion
		End Get
		Set(value As clDBPropertyString)
			_PatchVersion = value
		End Set
	End Property

	''' <summary>
	''' Patch-Versionsstand des dalmeRia-Moduls
	''' </summary>
	<Description("Gibt den Patch-Versionsstand des dalmeRia Datenbankschemas an.")>
	<Category("System")>
	Public Property PatchVersionAIF As clDBPropertyString
		Get
			Return _PatchVersionAIF
		End Get
		Set(value As clDBPropertyString)
			_PatchVersionAIF = value
		End Set
	End Property

	''' <summary>
	''' Patch-Versionsstand des gemeinsamen DB
	''' </summary>
	<Description("Gibt den Patch-Versionsstand des gemeinsamen Datenbankschemas an.")>
	<Category("System")>
	Public Property PatchVersionDB As clDBPropertyString
		Get
			Return _PatchVersionDB
		End Get
		Set(value As clDBPropertyString)
			_PatchVersionDB = value
		End Set
	End Property

	''' <summary>
	''' Patch-Versionsstand des Konfigurationsmanagements
	''' </summary>
	<Description("Gibt den Patch-Versionsstand des Configurationsmanagements an.")>
	<Category("System")>
	Public Property PatchVersionConfigManagement As clDBPropertyString
		Get
			Return _PatchVersionConfigManagement
		End Get
		Set(value As clDBPropertyString)
			_PatchVersionConfigManagement = value
		End Set
	End Property

	''' <summary>
	''' Patch-Versionsstand des DB bevor der Update des Fieldmap stattfindet
	''' </summary>
	<Description("Gibt den Patch-Versionsstand der FieldMap vor dem normalen Fieldmap-Update an.")>
	<Category("System")>
	<DeprecatedSetting>
	Public Property PatchVersionPreFieldMapUpdate As clDBPropertyString
		Get
			Return _PatchVersionPreFieldMapUpdate
		End Get
		Set(value As clDBPropertyString)
			_PatchVersionPreFieldMapUpdate = value
		End Set
	End Property

	''' <summary>
	''' Aktuelle Fieldmap Version (ixbeRen)
	''' </summary>
	<Description("Version der ixbeRen Fieldmap")>
	<Category("System")>
	Public Property FieldmapVersionIxbeRen As clDBPropertyString
		Get
			Return _FieldmapVersionIxbeRen
		End Get
		Set(value As clDBPropertyString)
			_FieldmapVersionIxbeRen = value
		End Set
	End Property

	''' <summary>
	''' Aktuelle Fieldmap Version (dalmeRia)
	''' </summary>
	<Description("Version der dalmeRia Fieldmap")>
	<Category("System")>
	Public Property FieldmapVersionDalmeRia As clDBPropertyString
		Get
			Return _FieldmapVersionDalmeRia
		End Get
		Set(value As clDBPropertyString)
			_FieldmapVersionDalmeRia = value
		End Set
	End Property

	''' <summary>
	''' Temp: Schalter
	''' </summary>
	<Description("Debug Flags")>
	<Category("System")>
	Public Property DebugFlags As clDBPropertyString
		Get
			Return _DebugFlags
		End Get
		Set(value As clDBPropertyString)
			_DebugFlags = value
		End Set
	End Property

	''' <summary>
	''' Konto für den X1 KiStAM Service welcher u.a. zum Testingzweck der Demofirmen-Mandanten schon zugeordnet werden kann.
	''' </summary>
	<Description("Kirchensteuerabzugsmerkmal-Account")>
	<Category("System")>
	<Editor("garveLin.KiStAMKonfigurationEditor", GetType(UITypeEditor))>
	Public Property KiStAMAccountConfiguration As clDBPropertyString
		Get
			Return _KiStAMAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_KiStAMAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Konto für den X1 BBK InvV-Service welcher u.a. zum Testingzweck in Produktivsystemen der Demofirmen-Mandanten schon zugeordnet werden kann.
	''' </summary>
	<Description("Bundesbank-ExtraNet-Account")>
	<Category("System")>
	<Editor("garveLin.BbkINVVKonfigurationEditor", GetType(UITypeEditor))>
	Public Property BbkInvVAccountConfiguration As clDBPropertyString
		Get
			Return _BbkInvVAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_BbkInvVAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Konto für die Abgabe der Meldung an die Bundesbank Aussenwirtschaftsstatistik.
	''' </summary>
	<Description("BundesbankAWS-ExtraNet-Account")>
	<Category("System")>
	<Editor("garveLin.BbkAWSKonfigurationEditor", GetType(UITypeEditor))>
	Public Property BbkAWSAccountConfiguration As clDBPropertyString
		Get
			Return _BbkAWSAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_BbkAWSAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Konto für die Abgabe der Meldung an den Bundesbank Auslandszahlungs Einzelmeldeverfahren.
	''' </summary>
	<Description("BundesbankAWZEL-ExtraNet-Account")>
	<Category("System")>
	<Editor("garveLin.BbkAWZELKonfigurationEditor", GetType(UITypeEditor))>
	Public Property BbkAWZELAccountConfiguration As clDBPropertyString
		Get
			Return _BbkAWZELAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_BbkAWZELAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Konto für die Abgabe der Meldung an die Bundesbank Außenwirtschaftsstatistik (AUSWI)
	''' </summary>
	<Description("BundesbankAUSWI-ExtraNet-Account")>
	<Category("System")>
	<Editor("garveLin.BbkAUSWIKonfigurationEditor", GetType(UITypeEditor))>
	Public Property BbkAUSWIAccountConfiguration As clDBPropertyString
		Get
			Return _BbkAUSWIAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_BbkAUSWIAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Konto für den Elster Belegabgabeservice welcher u.a. zum Testingzweck der Demofirmen-Mandanten schon zugeordnet werden kann.
	''' </summary>
	<Description("Elster-Account")>
	<Category("System")>
	<Editor("garveLin.ElsterKonfigurationEditor", GetType(UITypeEditor))>
	Public Property ElsterAccountConfiguration As clDBPropertyString
		Get
			Return _ElsterAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_ElsterAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Konto für den Bafin Meldeserviceservice welcher u.a. zum Testingzweck der Demofirmen-Mandanten schon zugeordnet werden kann.
	''' </summary>
	<Description("Bafin-Account")>
	<Category("System")>
	<Editor("garveLin.BafinKonfigurationEditor", GetType(UITypeEditor))>
	Public Property BafinAccountConfiguration As clDBPropertyString
		Get
			Return _BafinAccountConfiguration
		End Get
		Set(value As clDBPropertyString)
			_BafinAccountConfiguration = value
		End Set
	End Property

	''' <summary>
	''' Ms. ab denen ein TraceTimed-Statement als langlaufend geloggt werden soll.
	''' </summary>
	<Description("Millisekunden für clTraceTimed-Statements die ins Syslog gelogged werden")>
	<Category("System")>
	Public Property LongRunningStatementLogging As clDBPropertyInt
		Get
			Return _LongRunningStatementLogging
		End Get
		Set(value As clDBPropertyInt)
			_LongRunningStatementLogging = value
		End Set
	End Property

	''' <summary>
	''' Die geplante Variante der Legacy Unterstützung: Welche RING soll angezeigt werden?
	''' </summary>
	<Description("Releaseart die bei der Prüfung auf Updates vorgeschlagen wird (10=Stable (Standard), 15=StableTest, 20=Release, 30=Test)")>
	<Category("System")>
	Public Property ReleaseRing As clDBPropertyInt
		Get
			Return _ReleaseRing
		End Get
		Set(value As clDBPropertyInt)
			_ReleaseRing = value
		End Set
	End Property

	''' <summary>
	''' UID für das Ticket-System, falls es nicht die Datenbank-UID sein soll
	''' </summary>
	<Description("Ticket-System UID, Default=Leer = Identisch mit UID")>
	<Category("System")>
	Public Property TicketSystemDeviatingUID As clDBPropertyString
		Get
			Return _TicketSystemDeviatingUID
		End Get
		Set(value As clDBPropertyString)
			_TicketSystemDeviatingUID = value
		End Set
	End Property

	''' <summary>
	''' Lizenzkeys für UI-Lokalisierung
	''' </summary>
	<Description("Lizenz-keys für mehrsprachige Benutzeroberfläche")>
	<Category("System")>
	Public Property UILocalizationLicenseKeys As clDBPropertyString
		Get
			Return _UILocalizationLicenseKeys
		End Get
		Set(value As clDBPropertyString)
			_UILocalizationLicenseKeys = value
		End Set
	End Property

	''' <summary>
	''' Liste der installierten Zustatzpakete
	''' </summary>
	<Description("Liste der installierten Zustatzpakete")>
	<Category("System")>
	Public Property InstalledModules As clDBPropertyString
		Get
			Return _InstalledModules
		End Get
		Set(value As clDBPropertyString)
			_InstalledModules = value
		End Set
	End Property

	''' <summary>
	''' Der letzte in die Revisionskontrolle gesynchte Anpassungscode
	''' </summary>
	<Description("Letzter erfolgreicher Zeitpunkt an dem die Systemanpassungen gesichert wurden.")>
	<Category("System")>
	Public Property RevisionCtlLastSubmitCommitCode As clDBPropertyString
		Get
			Return _RevisionCtlLastSubmitCommitCode
		End Get
		Set(value As clDBPropertyString)
			_RevisionCtlLastSubmitCommitCode = value
		End Set
	End Property

	''' <summary>
	''' Liste von Host-Overrides
	''' </summary>
	<Description("Liste von DNS Hosts-Overrides. Format: Ein Eintrag pro Host mit Name=ip")>
	<Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(UITypeEditor))>
	<Category("System")>
	Public Property WebHostOverrides As String()
		Get
			Return _WebHostOverrides.Value.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
		End Get
		Set(value As String())
			_WebHostOverrides.Value = String.Join(vbCrLf, value)
		End Set
	End Property

	''' <summary>
	''' AccountExtendedPublicKey des Systemwalltets für die Generierung der Walletadressen im Web
	''' </summary>
	<Description("Der Account Extended Public Key des Systemwallets für die Generierung der Walletadressen im Web.")>
	<Category("System")>
	<WebSynchronize(True)>
	Public Property AccountExtendedPublicKey As clDBPropertyString
		Get
			Return _AccountExtendedPublicKey
		End Get
		Set(value As clDBPropertyString)
			_AccountExtendedPublicKey = value
		End Set
	End Property

	''' <summary>
	''' Diese Adresse dient als Sicherheit um die erzeugten Smartcontracts im Notfall ungültig zu machen
	''' </summary>
	<Description("Diese Walletadresse dient als Sicherheit für die erzeugten Smartcontracts und wird nur mit der Adresse hier hinterlegt. Die Adresse sollte in einem Steelwallet verwahrt werden und wird nur im Notfall benötigt.")>
	<Category("System")>
	<WebSynchronize(True)>
	Public Property RescueWalletAddress As clDBPropertyString
		Get
			Return _RescueWalletAddress
		End Get
		Set(value As clDBPropertyString)
			_RescueWalletAddress = value
		End Set
	End Property

	''' <summary>
	''' Konfigurationseinstellungen um weitere erlaubte Zeichen für das KontoNr-Feld, in dem auch Walletadressen hinterlegt werden, zu definieren.
	''' </summary>
	<Description("Weitere erlaubte Zeichen für das KontoNr-Feld, in dem auch Walletadressen hinterlegt werden.")>
	<Category("System")>
	<DeprecatedSetting>
	Public Property BLZWalletFormatAdditionalCharacters As clDBPropertyString
		Get
			Return _BLZWalletFormatAdditionalCharacters
		End Get
		Set(value As clDBPropertyString)
			_BLZWalletFormatAdditionalCharacters = value
		End Set
	End Property

	''' <summary>
	''' Kennzeichnet ob XML-Formatierung angewandt wird. ( synchronisiert in ONLINE)
	''' </summary>
	Friend Property mbXmlEncodeDatabaseFields As clDBPropertyBoolean
		Get
			Return _mbXmlEncodeDatabaseFields
		End Get
		Set(value As clDBPropertyBoolean)
			_mbXmlEncodeDatabaseFields = value
		End Set
	End Property
	''' <summary>
	''' Kennzeichnet ob XML-Formatierung angewandt wird in Webapplikationen.
	''' </summary>
	<Description("Werte in Datenbankfeldern XML-Konform codiert speichern")>
	<Category("System")>
	<HiddenSetting>
	Friend ReadOnly Property XmlEncodeDatabaseFields As Boolean
		Get
			Return mbXmlEncodeDatabaseFields.Value
		End Get
	End Property

	Friend Property mbWebUseXmlEncodedValues As clDBPropertyBoolean
		Get
			Return _mbWebUseXmlEncodedValues
		End Get
		Set(value As clDBPropertyBoolean)
			_mbWebUseXmlEncodedValues = value
		End Set
	End Property
	''' <summary>
	''' Kennzeichnet ob XML-Formatierung angewandt wird in Webapplikationen.
	''' </summary>
	<Description("Werte in Web Datenbankfeldern XML-Konform codiert speichern")>
	<Category("System")>
	<WebSynchronize(True)>
	<HiddenSetting>
	Public Property WebUseXmlEncodedValues As Boolean
		Set(value As Boolean)
			If mbXmlEncodeDatabaseFields.Value = value Then
				Return
			End If

			If value = True Then
				Return
			End If

			If Not RightsManager.IsAdmin() Then
				ShowError(_T("Diese Änderung darf nur der Dienstleister vornehmen!", Nothing))
				Return
			End If

			If Not mdEService.MwSupportsNonXmlEncodedValues.Value Then
				ShowError(_T("Diese Version des MW unterstützt die Sicherung in nicht-XML-Formatierung noch nicht.", Nothing))
				Return
			End If

			If (value = False) AndAlso (XmlEncodeDatabaseFields = True) Then
				ShowError(_T("Bevor die XML-Codierung deaktiviert wird, muss sie zunächst für alle nicht-web Datenbankfelder deaktiviert werden", Nothing))
				Return
			End If

			If (mdDeEncode.MwNeedsXmlEncodedValues = True) Then
				mbWebUseXmlEncodedValues.Value = value
				ShowInfo(_T("MandantenWeb-Daten müssen neuerlich synchronisiert werden", Nothing), Nothing)
			End If
		End Set
		Get
			Return mbWebUseXmlEncodedValues.Value
		End Get
	End Property


	<Description("Erlaubt das Update der Software über das manuelle Aktualisieren der Exe im Updatepfad über den Updatedialog. Das Recht dafür muss den entsprechenden Benutzern nochmal explizit erlaubt werden.")>
	<Category("System")>
	<DeprecatedSetting>
	Public Property AllowManualUpdate As clDBPropertyBoolean
		Get
			Return _AllowManualUpdate
		End Get
		Set(value As clDBPropertyBoolean)
			_AllowManualUpdate = value
		End Set
	End Property

	''' <summary>
	''' Setzt alle Konfigurationsdatensätze in der Produktionsdatenbank auf Nur Anzeigen
	''' </summary>
	<Description("Zeigt alle Konfigurationsdatensätze in der Produktionsdatenbank nur noch readonly an.")>
	<Category("System")>
	<DeprecatedSetting>
	<ConfigmanagementSetting>
	Public Property ConfigIsReadOnlyInProduction As clDBPropertyBoolean
		Get
			Return _ConfigIsReadOnlyInProduction
		End Get
		Set(value As clDBPropertyBoolean)
			_ConfigIsReadOnlyInProduction = value
		End Set
	End Property
#End Region

#Region "Schnittstellen"
	''' <summary>
	''' A2A-Schnittstelle aktiviert/deaktivert
	''' </summary>
	<Description("A2A aktivieren")>
	<Category("Schnittstellen")>
	Public Property A2A As clDBPropertyBoolean
		Get
			Return _A2A
		End Get
		Set(value As clDBPropertyBoolean)
			_A2A = value
		End Set
	End Property

	''' <summary>
	''' Finance Pro XP Datenbankname
	''' </summary>
	<Description("Name der FinanceProXP/GenesisWorld Datenbank")>
	<Category("Schnittstellen")>
	Public Property FinanceProXPDatabase As clDBPropertyString
		Get
			Return _FinanceProXPDatabase
		End Get
		Set(value As clDBPropertyString)
			_FinanceProXPDatabase = value
		End Set
	End Property

	<Description("mimevelLive Server-Adresse")>
	<Category("Schnittstellen")>
	Public Property MimevelLiveServerAddress As clDBPropertyString
		Get
			Return _MimevelLiveServerAddress
		End Get
		Set(value As clDBPropertyString)
			_MimevelLiveServerAddress = value
		End Set
	End Property

	<Description("mimevel.Live ApiKey für die xmltransfer Synchronisierung mit einer mimevel.live-Instanz")>
	<PasswordPropertyText(True)>
	<Category("System")>
	Public Property MimevelLiveSyncApiKey As clDBEncryptedPropertyString
		Get
			Return _MimevelLiveSyncApiKey
		End Get
		Set(value As clDBEncryptedPropertyString)
			_MimevelLiveSyncApiKey = value
		End Set
	End Property

	<Description("Liste von zusätzlichen CORS Header für die mimevel.live-Instanz. Jede Zeile enthält eine URL.")>
	<Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(UITypeEditor))>
	<Category("System")>
	Public Property MimevelLiveAdditionalCORSHeaders As String()
		Get
			Return _MimevelLiveAdditionalCORSHeaders.Value.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
		End Get
		Set(value As String())
			_MimevelLiveAdditionalCORSHeaders.Value = String.Join(vbCrLf, value)
		End Set
	End Property
#End Region

	''' <summary>
	''' clSettings.clJwtSecrets
	''' </summary>
	Private Property FrontdeskJwtSecretsEncrypted As clDBEncryptedKeyPropertyString
		Get
			Return _FrontdeskJwtSecretsEncrypted
		End Get
		Set(value As clDBEncryptedKeyPropertyString)
			_FrontdeskJwtSecretsEncrypted = value
		End Set
	End Property


	<Description("Legt das secret für die JWT-Key Generierung im mimevelLive Frontdesk fest")>
	<PasswordPropertyText(True)>
	<Category("System")>
	<HiddenSetting>
	Public Property FrontdeskJwtSecrets As clSettings.clJwtSecrets
		Get
			Return clSettings.clJwtSecrets.FromXML(FrontdeskJwtSecretsEncrypted.Value)
		End Get
		Set(value As clSettings.clJwtSecrets)
			FrontdeskJwtSecretsEncrypted.Value = value.ToXML()
		End Set
	End Property


	''' <summary>
	''' clSettings.clJwtSecrets
	''' </summary>
	Private Property OpenDataJwtSecretsEncrypted As clDBEncryptedKeyPropertyString
		Get
			Return _OpenDataJwtSecretsEncrypted
		End Get
		Set(value As clDBEncryptedKeyPropertyString)
			_OpenDataJwtSecretsEncrypted = value
		End Set
	End Property

	<Description("Legt das secret für die JWT-Key Generierung im mimevelLive OpenData fest")>
	<PasswordPropertyText(True)>
	<Category("System")>
	<HiddenSetting>
	Public Property OpenDataJwtSecrets As clSettings.clJwtSecrets
		Get
			Return clSettings.clJwtSecrets.FromXML(OpenDataJwtSecretsEncrypted.Value)
		End Get
		Set(value As clSettings.clJwtSecrets)
			OpenDataJwtSecretsEncrypted.Value = value.ToXML()
		End Set
	End Property


	''' <summary>
	''' clSettings.clJwtSecrets
	''' </summary>
	Private Property BackofficeJwtSecretsEncrypted As clDBEncryptedKeyPropertyString
		Get
			Return _BackofficeJwtSecretsEncrypted
		End Get
		Set(value As clDBEncryptedKeyPropertyString)
			_BackofficeJwtSecretsEncrypted = value
		End Set
	End Property

	<Description("Legt das secret für die JWT-Key Generierung im mimevelLive Backoffice fest")>
	<PasswordPropertyText(True)>
	<Category("System")>
	<HiddenSetting>
	Public Property BackofficeJwtSecrets As clSettings.clJwtSecrets
		Get
			Return clSettings.clJwtSecrets.FromXML(BackofficeJwtSecretsEncrypted.Value)
		End Get
		Set(value As clSettings.clJwtSecrets)
			BackofficeJwtSecretsEncrypted.Value = value.ToXML()
		End Set
	End Property


	''' <summary>
	''' Der OIDC-Server benötigt einen Private-Key, um Tokens zu signieren. Für das Abstelchecken, ob ein Token
	''' auch wirklich von diesem Server stammt, gibt es einen public key. (Dies muss nicht geheim eingestuft werden, damit
	''' ist er auch nicht encrypted.)
	''' </summary>
	Private Property OidcServerPrivateKeyEncrypted As clDBEncryptedKeyPropertyString
		Get
			Return _OidcServerPrivateKeyEncrypted
		End Get
		Set(value As clDBEncryptedKeyPropertyString)
			_OidcServerPrivateKeyEncrypted = value
		End Set
	End Property

	''' <summary>
	''' lazy: Sofern der Key noch nicht erzeugt wurde, wird er nun erzeugt.
	''' </summary>
	<Description("Private key PEM für mimevelLive OIDC-Server")>
	<PasswordPropertyText(True)>
	<Category("System")>
	<HiddenSetting>
	Public ReadOnly Property OidcServerPrivateKey As String
		Get
			Dim key = OidcServerPrivateKeyEncrypted.Value
			If String.IsNullOrWhiteSpace(key) Then
				'neu erzeugen
				Using rsa = System.Security.Cryptography.RSA.Create(2048)
					key = rsa.ExportPkcs8PrivateKeyPem()
				End Using

				OidcServerPrivateKeyEncrypted.Value = key
			End If
			Return key
		End Get
	End Property

	''' <summary>
	''' Prüfinterval auf die Leerlauf-Sessions
	''' </summary>
	<Description("Prüfinterval auf Leerlauf-Sessions")>
	<Category("mimevelLive Backoffice")>
	Public Property LiveSessionIdleCheckInterval As clDBPropertyInt
		Get
			Return _LiveSessionIdleCheckInterval
		End Get
		Set(value As clDBPropertyInt)
			_LiveSessionIdleCheckInterval = value
		End Set
	End Property
#End Region
End Class
End Namespace
