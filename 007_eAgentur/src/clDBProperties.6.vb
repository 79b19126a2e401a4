' Exposes stored settings as properties for a property grid, importing System.ComponentModel for
' the Category, Description, Editor, TypeConverter and PasswordPropertyText attributes. Category
' groups each property in the grid and Description supplies its help text. Markers such as
' WebSynchronize, ConfigmanagementSetting, HiddenSetting and DeprecatedSetting tag a property for
' code elsewhere; nothing here reads them. Nearly every getter and setter just reads or replaces a
' private backing field declared in another part of the class, so all state lives in those wrapper
' objects. Two String() properties convert a newline-separated Value to and from an array, and
' GetAllowedPasskeyAuthenticators parses one stored string as XML.
Imports System.ComponentModel

Partial Public Class clDBProperties

    ''' <summary>
    ''' Each setting is held in a typed database-property wrapper. The properties below hand out the
    ''' wrapper itself, except WebServerPortalEnableRights and ProxyExclusions, which expose a
    ''' String() view built from a string wrapper's Value.
    ''' </summary>
    ''' <summary>
    ''' This is the only wrapper of the encrypted kind in this part of the class. The matching
    ''' property also carries PasswordPropertyText, so the property grid masks its text.
    ''' </summary>

    <Category("mimevelLive Backoffice"), Description("Minuten bis Sessions im Leerlauf geschlossen werden")>
    Public Property LiveSessionIdleTimeout() As clDBPropertyInt
        Get
            ' The getter hands out the wrapper itself, so a caller that changes its Value changes
            ' the setting without going through this property's setter.
            Return _LiveSessionIdleTimeout
        End Get
        Set(value As clDBPropertyInt)
            ' The setter swaps the whole wrapper held in the backing field rather than writing
            ' into the current wrapper's Value. Code that kept a reference to the previous wrapper
            ' does not see the new one.
            _LiveSessionIdleTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' The Editor is named by a string, so it is resolved when the grid opens the editor. Renaming
    ''' that type elsewhere is not caught at compile time. The text this editor produces is what
    ''' GetAllowedPasskeyAuthenticators later reads as XML.
    ''' </summary>
    <Category("mimevelLive Backoffice"), Description("Liste zugelassener FIDO2-Authentikatoren (AAGUIDs). '*' im AAGUID Feld erlaubt alle Authentikatoren."), Editor("eAgentur.AuthenticatorListEditor", GetType(Drawing.Design.UITypeEditor))>
    Public Property AllowedPasskeyAuthenticators As clDBPropertyString
        Get
            Return _AllowedPasskeyAuthenticators
        End Get
        Set(value As clDBPropertyString)
            _AllowedPasskeyAuthenticators = value
        End Set
    End Property
    ''' <summary>
    ''' The stored XML is parsed on every call and the result is not kept here. A caller that
    ''' changes the returned list must write new XML into AllowedPasskeyAuthenticators.Value for the
    ''' change to be stored.
    ''' </summary>
    Public Function GetAllowedPasskeyAuthenticators() As clSettings.clAuthenticatorList
        ' Parsing is delegated entirely to FromXML, so the handling of empty or malformed text,
        ' and of the '*' wildcard named in the description, depends on that method.
        Return clSettings.clAuthenticatorList.FromXML(AllowedPasskeyAuthenticators.Value)
    End Function

    ''' <summary>
    ''' Four address settings follow, each a plain string wrapper marked WebSynchronize(True).
    ''' Nothing in this part checks whether the text is a valid address.
    ''' </summary>
    <Category("Portal"), Description("Gibt die Adresse des mimevel xmltransfer Webservers an. Der Webserver wird dem Kunden von mimevel zugewiesen. Um mit einer mimevel.Live Instanz zu synchronisieren, MimevelLiveServerAddress und MimevelLiveSyncApiKey setzen!"), WebSynchronize(True)>
    Public Property WebServerAddress() As clDBPropertyString
        Get
            Return _WebServerAddress
        End Get
        Set(value As clDBPropertyString)
            _WebServerAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the address for the other portal type, stored separately from WebServerAddress and
    ''' read through its own wrapper.
    ''' </summary>
    <Category("Portal"), Description("Gibt die Adresse des xmltransfer Webservers an. Diese Adresse wird dem Kunden von mimevel zugewiesen."), WebSynchronize(True)>
    Public Property WebServerAddressVPPortal() As clDBPropertyString
        Get
            Return _WebServerAddressVPPortal
        End Get
        Set(value As clDBPropertyString)
            _WebServerAddressVPPortal = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the customer-portal server address, kept in its own backing field like the other
    ''' addresses.
    ''' </summary>
    <Category("Portal"), Description("Gibt die Adresse des Kundenportal-Servers an. Diese Adresse wird dem Kunden von mimevel zugewiesen."), WebSynchronize(True)>
    Public Property WebServerAddressKDPortal() As clDBPropertyString
        Get
            Return _WebServerAddressKDPortal
        End Get
        Set(value As clDBPropertyString)
            _WebServerAddressKDPortal = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the middleware server address. Like its neighbours, it is stored as free text.
    ''' </summary>
    <Category("Portal"), Description("Gibt die Adresse des mimevel Middlewareservers an. Der Middlewareservers wird dem Kunden von mimevel zugewiesen."), WebSynchronize(True)>
    Public Property WebServerAddressMiddleware() As clDBPropertyString
        Get
            Return _WebServerAddressMiddleware
        End Get
        Set(value As clDBPropertyString)
            _WebServerAddressMiddleware = value
        End Set
    End Property

    ''' <summary>
    ''' Per its description, the value holds base64 certificates separated by spaces in a single
    ''' string. Any splitting and decoding happens in code that reads this wrapper, not here.
    ''' </summary>
    <Category("Portal"), Description("Leerzeichen getrennte Liste von zusätzlichen SSL-Root-Zertifikaten denen vertraut werden soll als base64-codierter String"), WebSynchronize(True)>
    Public Property AdditionalAllowedSSLCerts As clDBPropertyString
        Get
            Return _AdditionalAllowedSSLCerts
        End Get
        Set(value As clDBPropertyString)
            _AdditionalAllowedSSLCerts = value
        End Set
    End Property

    ''' <summary>
    ''' The property stores only an integer; the flags are combined elsewhere. The description's
    ''' default total is the Or of the three newer SecurityProtocolType flags: 768 Or 3072 Or 12288
    ''' = 16128. Adding Tls (192) gives 16320. The values -1 and 0 act as special cases for the code
    ''' that reads the integer.
    ''' </summary>
    <Category("Portal"), Description("Oder-verknüpfte Werte aus System.Net.SecurityProtocolType. -1=System-Standard, 0=Default=tls1.1+tls1.2+tls1.3=16128, Tls=192, Tls1.1=768, Tls1.2=3072, Tls1.3=12288"), WebSynchronize(True)>
    Public Property AllowedTLSVersions() As clDBPropertyInt
        Get
            Return _AllowedTLSVersions
        End Get
        Set(value As clDBPropertyInt)
            _AllowedTLSVersions = value
        End Set
    End Property

    ''' <summary>
    ''' VB string literals have no backslash escapes, so the help text shows the separators exactly
    ''' as typed, with each doubled quote rendered as one quote.
    ''' </summary>
    <Category("Portal"), Description("Liste von vertrauten Proxies, z.B. '192.168.0.0/16, ::1/128'. Möglich Trenner:  "","", "";"", ""\\n""."), WebSynchronize(True)>
    Public Property TrustedIngressProxies As clDBPropertyString
        Get
            Return _TrustedIngressProxies
        End Get
        Set(value As clDBPropertyString)
            _TrustedIngressProxies = value
        End Set
    End Property

    ''' <summary>
    ''' Request and Send report settings come in pairs, one pair for each portal type, giving four
    ''' independent string wrappers. This one names the report used for the request step.
    ''' </summary>
    <Category("Portal"), Description("Gibt den Html-Bericht an, der verwendet werden soll um das neue Passwort zuzusenden."), WebSynchronize(True)>
    Public Property WebServerKDPortalResetPasswordRequestReport() As clDBPropertyString
        Get
            Return _WebServerKDPortalResetPasswordRequestReport
        End Get
        Set(value As clDBPropertyString)
            _WebServerKDPortalResetPasswordRequestReport = value
        End Set
    End Property
    ''' <summary>
    ''' The Send report's text carries %[pwd]% as the placeholder for the new password. Replacing
    ''' the placeholder happens in the code that renders the report.
    ''' </summary>
    <Category("Portal"), Description("Gibt den Html-Bericht an, der verwendet werden soll um das neue Passwort zuzusenden. Platzhalter für das neue Passwort ist %[pwd]%"), WebSynchronize(True)>
    Public Property WebServerKDPortalResetPasswordSendReport() As clDBPropertyString
        Get
            Return _WebServerKDPortalResetPasswordSendReport
        End Get
        Set(value As clDBPropertyString)
            _WebServerKDPortalResetPasswordSendReport = value
        End Set
    End Property

    ''' <summary>
    ''' This is the Request report for the other portal type, mirroring
    ''' WebServerKDPortalResetPasswordRequestReport with its own backing field.
    ''' </summary>
    <Category("Portal"), Description("Gibt den Html-Bericht an, der verwendet werden soll um das neue Passwort zuzusenden."), WebSynchronize(True)>
    Public Property WebServerVPPortalResetPasswordRequestReport() As clDBPropertyString
        Get
            Return _WebServerVPPortalResetPasswordRequestReport
        End Get
        Set(value As clDBPropertyString)
            _WebServerVPPortalResetPasswordRequestReport = value
        End Set
    End Property
    ''' <summary>
    ''' This is the Send report for the other portal type and uses the same %[pwd]% placeholder rule
    ''' as its customer-portal counterpart.
    ''' </summary>
    <Category("Portal"), Description("Gibt den Html-Bericht an, der verwendet werden soll um das neue Passwort zuzusenden. Platzhalter für das neue Passwort ist %[pwd]%"), WebSynchronize(True)>
    Public Property WebServerVPPortalResetPasswordSendReport() As clDBPropertyString
        Get
            Return _WebServerVPPortalResetPasswordSendReport
        End Get
        Set(value As clDBPropertyString)
            _WebServerVPPortalResetPasswordSendReport = value
        End Set
    End Property

    ''' <summary>
    ''' The policy is kept as a free string. Values other than simple, strong or insane are not
    ''' rejected here, so the code that applies the policy decides what happens with them.
    ''' </summary>
    <Category("Portal"), Description("simple=6 kleine alphanumerische Zeichen, strong=8 Zeichen, Groß- und Kleinbuchstaben und Ziffern, insane=10 Zeichen, Groß-/Klein, Ziffern und Sonderzeichen"), WebSynchronize(True)>
    Public Property PasswordStrengthPolicy() As clDBPropertyString
        Get
            Return _PasswordStrengthPolicy
        End Get
        Set(value As clDBPropertyString)
            _PasswordStrengthPolicy = value
        End Set
    End Property

    ''' <summary>
    ''' The flag only stores the choice. Switching it does not convert passwords that are already
    ''' stored.
    ''' </summary>
    <Category("Portal"), Description("Wenn true, werden Passwörter verschlüsselt (derzeit nur in den Webportalen)"), WebSynchronize(True)>
    Public Property EncryptPasswords() As clDBPropertyBoolean
        Get
            Return _EncryptPasswords
        End Get
        Set(value As clDBPropertyBoolean)
            _EncryptPasswords = value
        End Set
    End Property

    ''' <summary>
    ''' The TypeConverter supplies the choices the grid offers, but the value is still stored as
    ''' text in a string wrapper. The converter only affects how the value is edited and shown.
    ''' </summary>
    <Category("Portal"), Description("Datenbankfeld das als Login-Name im Kundenportal benutzt werden soll. Mögliche Werte: leer=10000=id ,email, nickname oder weblogin"), WebSynchronize(True), ConfigmanagementSetting, TypeConverter(GetType(clCustomerWebLoginFieldTypeConverter))>
    Public Property CustomerWebLoginField() As clDBPropertyString
        Get
            Return _CustomerWebLoginField
        End Get
        Set(value As clDBPropertyString)
            _CustomerWebLoginField = value
        End Set
    End Property

    ''' <summary>
    ''' This mirrors CustomerWebLoginField for the other login type and uses its own converter type.
    ''' The two settings are stored independently.
    ''' </summary>
    <Category("Portal"), Description("Datenbankfeld das als Login-Name im Vermittlerportal benutzt werden soll. Mögliche Werte: leer=50000=id ,email, nickname oder weblogin"), WebSynchronize(True), ConfigmanagementSetting, TypeConverter(GetType(clCarerWebLoginFieldTypeConverter))>
    Public Property CarerWebLoginField() As clDBPropertyString
        Get
            Return _CarerWebLoginField
        End Get
        Set(value As clDBPropertyString)
            _CarerWebLoginField = value
        End Set
    End Property

    ''' <summary>
    ''' The description makes this depend on uploads for EK and EV being active. This flag alone
    ''' does not turn those uploads on.
    ''' </summary>
    <Category("Portal"), Description("Neue Kunden- und Vertragsereignisse automatisch in das Kundenportal-Postfach einstellen (Hochladen für EK und EV muss ebenfalls aktiv sein)"), WebSynchronize(True)>
    Public Property SendEventsToCustomerPortalInbox As clDBPropertyBoolean
        Get
            Return _SendEventsToCustomerPortalInbox
        End Get
        Set(value As clDBPropertyBoolean)
            _SendEventsToCustomerPortalInbox = value
        End Set
    End Property


    ''' <summary>
    ''' The description makes this depend on uploads for EB being active. As with the customer
    ''' setting, the two must be enabled separately.
    ''' </summary>
    <Category("Portal"), Description("Neue Vermittlerereignisse automatisch in das Vertriebspartner-Postfach einstellen (Hochladen für EB muss ebenfalls aktiv sein)"), WebSynchronize(True)>
    Public Property SendEventsToCarerPortalInbox As clDBPropertyBoolean
        Get
            Return _SendEventsToCarerPortalInbox
        End Get
        Set(value As clDBPropertyBoolean)
            _SendEventsToCarerPortalInbox = value
        End Set
    End Property

    ''' <summary>
    ''' The category alone does not decide synchronisation. This Portal setting, like
    ''' MimevelOnlineAPIConfiguration and ForeignInboxElementCreation, carries no WebSynchronize
    ''' attribute, while its neighbours do.
    ''' </summary>
    <Category("Portal"), Description("WebServer Einstellungen für Postident, OpenData und weitere Einstellungen für Server to Server Kommunikation des mimevel Servers"), Editor("eAgentur.WebServerKonfigurationEditor", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property WebServerSettings As clDBPropertyString
        Get
            ' The grid edits this value through the WebServerKonfigurationEditor named in the
            ' attribute, but it is stored as one string wrapper.
            Return _WebServerSettings
        End Get
        Set(value As clDBPropertyString)
            _WebServerSettings = value
        End Set
    End Property

    ''' <summary>
    ''' This is not a wrapper property: the grid sees a String() and edits it with the framework's
    ''' StringArrayEditor, while the backing field stays a string wrapper.
    ''' </summary>
    <Category("Portal"), Description("Tabellen-IDs für Loginarten bei denen die Rechteverwaltung aktiviert wird, z.B. 10,50. Default:leer"), Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property WebServerPortalEnableRights As String()
        Get
            ' Value is split only on vbNewLine (CR+LF), and RemoveEmptyEntries drops blank lines.
            ' For example, "10" CR LF CR LF "50" gives {"10","50"}, but "10,50" on one line stays
            ' a single entry, and a bare LF does not split. An empty Value gives an empty array.
            ' Each call builds a new array, so changing its elements in place stores nothing.
            Return _WebServerPortalEnableRights.Value.Split({vbNewLine}, System.StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            ' The array is joined back with CR+LF, so {"10","50"} is stored as "10" CR LF "50".
            ' Empty elements survive the join but disappear on the next read. Passing Nothing
            ' makes String.Join throw ArgumentNullException.
            _WebServerPortalEnableRights.Value = String.Join(vbNewLine, value)
        End Set
    End Property

    <Category("Portal"), Description("Einstellungen für die mimevelOnline API"), Editor("eAgentur.clMimevelOnlineAPIConfigurationEditior", GetType(Drawing.Design.UITypeEditor)), ConfigmanagementSetting>
    Public Property MimevelOnlineAPIConfiguration() As clDBPropertyString
        Get
            ' The string is edited through the editor type named in the attribute. That name must
            ' match the editor type's full name exactly, because it is resolved from the string.
            Return _MimevelOnlineAPIConfiguration
        End Get
        Set(value As clDBPropertyString)
            _MimevelOnlineAPIConfiguration = value
        End Set
    End Property

    <Category("Portal"), Description("Alle Zeichen, die wegen Ähnlichkeit vom Aktivierungs-Code ausgeschlossen werden sollen."), WebSynchronize(True), ConfigmanagementSetting>
    Public Property ActivationCodeExcludeChars() As clDBPropertyString
        Get
            ' Per its description, every character listed in this string is left out when
            ' activation codes are built. The string is stored as entered.
            Return _ActivationCodeExcludeChars
        End Get
        Set(value As clDBPropertyString)
            _ActivationCodeExcludeChars = value
        End Set
    End Property

    <Category("Portal"), Description("Erzeugung der Empfänger Einträge für den fremden Posteingang bei Vermittlern aktiv"), HiddenSetting>
    Public Property ForeignInboxElementCreation As clDBPropertyBoolean
        Get
            ' HiddenSetting appears only on this property in this part of the class. Any effect it
            ' has depends on code that reads the attribute.
            Return _ForeignInboxElementCreation
        End Get
        Set(value As clDBPropertyBoolean)
            _ForeignInboxElementCreation = value
        End Set
    End Property

    <Category("Netzwerk"), Description("Einstellung für den Proxyserver, falls dieser für die Verbindung in das Internet nötig ist. (Proxy ist immer mit Port-Nr. anzugeben, z.B. ""proxy:3128"", Proxy mit Benutzername und Passwort: ""proxy:3128:{user}:{pwd}. Ohne Angabe wird ohne Anmeldung bzw. WIA=Windows Authentifizierung benutzt)")>
    Public Property ProxyServer() As clDBPropertyString
        Get
            ' The description allows host:port or host:port:user:pwd. The getter returns the raw
            ' text, so splitting it into parts happens in the code that reads the wrapper.
            Return _ProxyServer
        End Get
        Set(value As clDBPropertyString)
            _ProxyServer = value
        End Set
    End Property
    <Category("Netzwerk"), Description("Ausnahmen für URls, die nicht über den ProxyServer gehen sollen"), Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ProxyExclusions() As String()
        Get
            ' This works like WebServerPortalEnableRights: it splits on CR+LF and drops empty
            ' entries, giving one exclusion per line. Elements of the returned array are copies,
            ' and only assigning a whole array through the setter stores anything.
            Return _ProxyExclusions.Value.Split({vbNewLine}, System.StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            ' The array is joined with CR+LF in the same way as WebServerPortalEnableRights, so
            ' blank entries are lost on the next read. A Nothing array throws.
            _ProxyExclusions.Value = String.Join(vbNewLine, value)
        End Set
    End Property
    <Category("Netzwerk"), Description("Einstellung Socks5 Proxy für für SFTP-Verbindung (nur ELMA5 z.B. BzSt KiStAM) mit Authorisierung ""proxyusername@socks5server:1080"" bzw. ohne Authorisierung ""socks5server:1080"" )")>
    Public Property Socks5Proxy() As clDBPropertyString
        Get
            ' The expected forms are user@host:port, or host:port without authorisation. The
            ' password is kept separately in Socks5ProxyPassword.
            Return _Socks5Proxy
        End Get
        Set(value As clDBPropertyString)
            _Socks5Proxy = value
        End Set
    End Property

    <Category("Netzwerk"), Description("Passworts des Socks5 Proxy für für SFTP-Verbindung (nur ELMA5 z.B. BzSt KiStAM)"), PasswordPropertyText(True)>
    Public Property Socks5ProxyPassword As clDBEncryptedPropertyString
        Get
            ' The getter returns the encrypted wrapper itself. Masking in the grid changes only
            ' how the text is displayed.
            Return _Socks5ProxyPassword
        End Get
        Set(value As clDBEncryptedPropertyString)
            _Socks5ProxyPassword = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Maximale Anzahl von parallelen Threads für die Verarbeitung von Daten."), ConfigmanagementSetting>
    Public Property SyncProcessThreads As clDBPropertyInt
        Get
            ' Only the number is stored here. Limiting the thread count, and deciding what zero or
            ' a negative value means, falls to the sync code that reads it.
            Return _SyncProcessThreads
        End Get
        Set(value As clDBPropertyInt)
            _SyncProcessThreads = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Maximale Anzahl an Wiederholungsversuchen bei Verbindungsfehlern."), ConfigmanagementSetting>
    Public Property MaxHttpConnectRetries As clDBPropertyInt
        Get
            ' A retry limit stored as a plain integer. How many attempts in total it allows
            ' depends on the caller's loop.
            Return _MaxHttpConnectRetries
        End Get
        Set(value As clDBPropertyInt)
            _MaxHttpConnectRetries = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Die Daten aus den aufgeführten Tabellen werden bei der Synchronisation vollständig mit dem Webserver abgeglichen (komplette Synchronisation)."), ConfigmanagementSetting>
    Public Property ExportTables() As clDBPropertyString
        Get
            ' The four table-list settings that follow each hold one string of table names for a
            ' different transfer direction. Nothing here prevents one table from appearing in more
            ' than one list.
            Return _ExportTables
        End Get
        Set(value As clDBPropertyString)
            _ExportTables = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Die Daten aus den aufgeführten Tabellen werden bei der Synchronisation nur vom Webserver heruntergeladen. (nur Download)"), ConfigmanagementSetting>
    Public Property ImportTables() As clDBPropertyString
        Get
            ' This list is for download-only tables. It is stored and edited separately from
            ' ExportTables.
            Return _ImportTables
        End Get
        Set(value As clDBPropertyString)
            _ImportTables = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Die Daten aus den aufgeführten Tabellen werden bei der Synchronisation nur zum Webserver übertragen. (nur Upload, keine Veränderung der lokalen Daten)"), ConfigmanagementSetting>
    Public Property MasterTables() As clDBPropertyString
        Get
            ' This list is for upload-only tables and, per the description, leaves local data
            ' unchanged.
            Return _MasterTables
        End Get
        Set(value As clDBPropertyString)
            _MasterTables = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Die Daten aus den aufgeführten Tabellen werden bei der Synchronisation heruntergeladen. Diese Daten sind für alle mimevel Kunden identisch."), ConfigmanagementSetting>
    Public Property CommonTables() As clDBPropertyString
        Get
            ' This list holds tables whose data, per the description, is the same for every
            ' customer installation.
            Return _CommonTables
        End Get
        Set(value As clDBPropertyString)
            _CommonTables = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Weitere Owner, von denen Daten bei der Synchronisation heruntergeladen werden sollen.")>
    Public Property DownloadAdditionalOwners() As clDBPropertyString
        Get
            ' Unlike the other Synchronisation settings, this one carries no
            ' ConfigmanagementSetting marker.
            Return _DownloadAdditionalOwners
        End Get
        Set(value As clDBPropertyString)
            _DownloadAdditionalOwners = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Anzahl der Datensätze, die bei einem Upload übermittelt werden."), ConfigmanagementSetting>
    Public Property UploadMaxRecords() As clDBPropertyInt
        Get
            ' This is the record count for ordinary uploads. Deletions and uploads with documents
            ' have their own limits in the next two settings.
            Return _UploadMaxRecords
        End Get
        Set(value As clDBPropertyInt)
            _UploadMaxRecords = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Anzahl der Datensätze, die beim Upload von Löschungen übermittelt werden. (Löschungen sind aufwändiger zu verarbeiten, als 'normale' Uploads)"), ConfigmanagementSetting>
    Public Property UploadMaxDeletedRecords() As clDBPropertyInt
        Get
            ' Deletions have their own, separately tuned batch size, because they cost more to
            ' process than ordinary uploads.
            Return _UploadMaxDeletedRecords
        End Get
        Set(value As clDBPropertyInt)
            _UploadMaxDeletedRecords = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Anzahl der Datensätze, die bei einem Upload mit den zugehörigen Dateien übermittelt werden."), ConfigmanagementSetting>
    Public Property UploadMaxRecordsWithDocuments() As clDBPropertyInt
        Get
            ' This count is separate from UploadMaxRequestSizeWithDocuments. A batch is capped by
            ' the number of records here and by the request size in megabytes there.
            Return _UploadMaxRecordsWithDocuments
        End Get
        Set(value As clDBPropertyInt)
            _UploadMaxRecordsWithDocuments = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Maximalgröße eines Upload-Requests inkl Dateien in MByte."), ConfigmanagementSetting>
    Public Property UploadMaxRequestSizeWithDocuments As clDBPropertyInt
        Get
            ' This limit is in megabytes, while UploadMaxDocumentSize is in kilobytes. A limit of
            ' 5 here equals 5120 in that setting, so unit mix-ups are easy.
            Return _UploadMaxRequestSizeWithDocuments
        End Get
        Set(value As clDBPropertyInt)
            _UploadMaxRequestSizeWithDocuments = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Maximale Anzahl der Übertragungen für einen Punkt der Synchronisation."), ConfigmanagementSetting>
    Public Property UploadMaxRuns As clDBPropertyInt
        Get
            ' Per its description, this caps how many transfers one sync step may make, which
            ' bounds repeated upload batches.
            Return _UploadMaxRuns
        End Get
        Set(value As clDBPropertyInt)
            _UploadMaxRuns = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Anzahl der Datensätze, die bei einem Download übermittelt werden."), ConfigmanagementSetting>
    Public Property DownloadMaxRecords() As clDBPropertyInt
        Get
            ' This is the download counterpart of UploadMaxRecords, stored separately.
            Return _DownloadMaxRecords
        End Get
        Set(value As clDBPropertyInt)
            _DownloadMaxRecords = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Maximale Anzahl Downloads pro Tabelle und Owner der Synchronisation."), ConfigmanagementSetting>
    Public Property DownloadMaxRuns() As clDBPropertyInt
        Get
            ' Per its description, the cap applies per table and per owner, so more owners allow
            ' more downloads in total.
            Return _DownloadMaxRuns
        End Get
        Set(value As clDBPropertyInt)
            _DownloadMaxRuns = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Maximale Größe eines Dokuments in kB welches noch hochgeladen wird."), ConfigmanagementSetting>
    Public Property UploadMaxDocumentSize() As clDBPropertyInt
        Get
            ' The limit is in kilobytes, unlike the megabyte request limit above.
            Return _UploadMaxDocumentSize
        End Get
        Set(value As clDBPropertyInt)
            _UploadMaxDocumentSize = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Automatische Lösungs-Strategie für Mergekonflikte. classic=wie bisher -> nur BE_User-Feld"), Editor("eAgentur.MergeConflictStrategyEditor", GetType(Drawing.Design.UITypeEditor)), ConfigmanagementSetting>
    Public Property ConflictSolvingStrategy() As clDBPropertyString
        Get
            ' Both conflict strategies share MergeConflictStrategyEditor, and "classic" is the
            ' documented legacy value.
            Return _ConflictSolvingStrategy
        End Get
        Set(value As clDBPropertyString)
            _ConflictSolvingStrategy = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Automatische Lösungs-Strategie für Mergekonflikte in Tabellen die kein Logging haben. classic=wie bisher -> nur BE_User-Feld"), Editor("eAgentur.MergeConflictStrategyEditor", GetType(Drawing.Design.UITypeEditor)), ConfigmanagementSetting>
    Public Property ConflictSolvingStrategyNonLogTables() As clDBPropertyString
        Get
            ' This strategy applies only to tables without logging. It is stored independently of
            ' ConflictSolvingStrategy, so the two can differ.
            Return _ConflictSolvingStrategyNonLogTables
        End Get
        Set(value As clDBPropertyString)
            _ConflictSolvingStrategyNonLogTables = value
        End Set
    End Property

    <Category("Synchronisation"), Description("Gibt an, ob bei der Synchronisation immer alle Datensätze übertragen werden sollen."), DeprecatedSetting>
    Public Property AlwaysCompleteTable() As clDBPropertyBoolean
        Get
            ' DeprecatedSetting is only a marker: the property is still fully readable and
            ' writable through its wrapper.
            Return _AlwaysCompleteTable
        End Get
        Set(value As clDBPropertyBoolean)
            _AlwaysCompleteTable = value
        End Set
    End Property

End Class
