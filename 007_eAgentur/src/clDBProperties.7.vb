' Declares, as part of the partial clDBProperties class, the settings for synchronisation, case
' management, notifications, the four-eyes principle, mail release and ID counters. Most settings
' are auto-properties, each initialised with its own clDBPropertyBoolean, clDBPropertyString or
' clDBPropertyInt object. The first constructor argument repeats the property name, and the
' second, where given, is the default. Category and Description attributes from
' System.ComponentModel group and label the settings for designers such as property grids. The two
' upload-behaviour properties are different: they expose an enum and use a shared type converter
' instance to read and write the text held in an underscore-prefixed setting object.
Imports System.ComponentModel
Imports eAgentur.Net.Tools

Partial Public Class clDBProperties

#Region "Properties"

#Region "Synchronisation"

    ''' <summary>
    ''' The property holds the setting object rather than a plain Boolean, so the value is read and
    ''' written through that object; the default here is False.
    ''' </summary>
    <Category("Synchronisation"), Description("Gibt an, ob bei der Synchronisation immer geprüft werden soll, ob referenzierte Datensätze bereits synchronisiert sind.")>
    <ConfigmanagementSetting>
    Public Property AlwaysCheckReferences As New clDBPropertyBoolean("AlwaysCheckReferences", False)

    ''' <summary>
    ''' Only the name is passed, so no default is given; SyncProfiles and SyncUsername also carry no
    ''' ConfigmanagementSetting attribute, unlike most of their neighbours.
    ''' </summary>
    <Category("Synchronisation"), Description("Liste mit den Synchronisierprofilen")> _
    Public Property SyncProfiles As New clDBPropertyString("SyncProfiles")

    <Category("Synchronisation"), Description("Abweichender Benutzername für die Synchronisierung")> _
    Public Property SyncUsername As New clDBPropertyString("SyncUsername")

    ''' <summary>
    ''' Defaults to True, so the collective pre-check runs unless it is switched off explicitly.
    ''' </summary>
    <Category("Synchronisation"), Description("Aktiviert beschleunigte Synchronisation durch vorherige Sammelprüfung")>
    <ConfigmanagementSetting>
    Public Property UseSyncPeek As New clDBPropertyBoolean("UseSyncPeek", True)
    ''' <summary>
    ''' Exposes an enum but stores text, and the TypeConverter attribute makes the same converter
    ''' available to designers that edit this property.
    ''' </summary>
    <Category("Synchronisation"), Description("Statt nur Systemlog-Eintrag eine Exception werfen wenn die hochzuladende Datei lokal nicht existiert")>
    <ConfigmanagementSetting()>
    <TypeConverter(GetType(clUploadLocalFileNotFoundBehaviourTypeConverter))>
    Public Property SyncUploadLocalFileNotFoundBehaviour As clSyncSystem.enUploadLocalFileNotFoundBehaviour
        Get
            ' The stored StringValue is turned back into an enum member by the converter's shared
            ' Instance; nothing in this getter checks the text before ValueFromString parses it.
            Return clUploadLocalFileNotFoundBehaviourTypeConverter.Instance.ValueFromString(_SyncUploadLocalFileNotFoundBehaviour.StringValue)
        End Get
        Set(value As clSyncSystem.enUploadLocalFileNotFoundBehaviour)
            ' ToString writes the enum member name, which is the text the getter later hands to
            ' ValueFromString, so renaming an enum member changes what gets stored.
            _SyncUploadLocalFileNotFoundBehaviour.Value = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Mirrors SyncUploadLocalFileNotFoundBehaviour, but has its own backing setting object and
    ''' uses the same converter, so the two can be set independently; these accessors do not check
    ''' any ordering between them.
    ''' </summary>
    <Category("Synchronisation"), Description("Statt nur Systemlog-Eintrag eine Exception werfen wenn die hochzuladende Datei lokal nicht existiert und im CMS System referenziert ist. Sollte eine stärkere Behandlung des Fehlers als die Einstellung SyncUploadLocalFileNotFoundBehaviour haben.")>
    <ConfigmanagementSetting()>
    <TypeConverter(GetType(clUploadLocalFileNotFoundBehaviourTypeConverter))>
    Public Property SyncUploadLocalCMSFileNotFoundBehaviour As clSyncSystem.enUploadLocalFileNotFoundBehaviour
        Get
            ' Reads from _SyncUploadLocalCMSFileNotFoundBehaviour, not from the backing object of
            ' the non-CMS setting.
            Return clUploadLocalFileNotFoundBehaviourTypeConverter.Instance.ValueFromString(_SyncUploadLocalCMSFileNotFoundBehaviour.StringValue)
        End Get
        Set(value As clSyncSystem.enUploadLocalFileNotFoundBehaviour)
            ' As with the other upload setting, the enum member name becomes the stored text.
            _SyncUploadLocalCMSFileNotFoundBehaviour.Value = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' The value is stored in seconds: the default 7200 divided by 3600 gives the two hours named
    ''' in the description, and 1800, for example, would mean half an hour.
    ''' </summary>
    <Category("Synchronisation"), Description("Download aller Änderungen seit X Sekunden seit letzem Upload, Default= 2 Stunden = 7200 Sekunden")>
    <ConfigmanagementSetting>
    Public Property DownloadOffsetSeconds As New clDBPropertyInt("DownloadOffsetSeconds", 7200)

    ''' <summary>
    ''' Defaults to True, so missing event documents are fetched during the change download unless
    ''' this is disabled.
    ''' </summary>
    <Category("Synchronisation"), Description("Lokal fehlende Dokumente beim herunterladen der geänderten Ereignisse herunterladen")>
    <ConfigmanagementSetting>
    Public Property DownloadMissingEventFiles As New clDBPropertyBoolean("DownloadMissingEventFiles", True)

    ''' <summary>
    ''' Defaults to True, so changes come back in the upload response rather than in a separate
    ''' request.
    ''' </summary>
    <Category("Synchronisation"), Description("Änderungen in der Web-Datenbank als Antwort auf den Upload zurückliefern, statt in einem getrennten Request")>
    <ConfigmanagementSetting>
    Public Property ReturnChangesWithUpload As New clDBPropertyBoolean("ReturnChangesWithUpload", True)

    ''' <summary>
    ''' Defaults to False and has no ConfigmanagementSetting attribute; according to its
    ''' description, turning it on stops synchronisation with other servers.
    ''' </summary>
    <Category("Synchronisation"), Description("Als Syncserver starten der das ReplicationDate setzt (nur bei mimevel.Live möglich). Deaktiviert die Synchronisierung mit anderen Servern!")>
    Public Property ActAsXmltransferServer As New clDBPropertyBoolean("ActAsXmltransferServer", False)
#End Region

#Region "Vorgangssystem"

    ''' <summary>
    ''' The default is a comma-separated list of eleven field codes, and the spaces before B2802 are
    ''' part of the stored text. According to the description, a two-character entry selects a whole
    ''' table and a leading minus excludes a field.
    ''' </summary>
    <Category("Vorgangssystem"), Description("Felder bei denen Änderungen im Backoffice die Prüf- und Dokumentationsverpflichtung über Vorgänge erfordern. Angabe von ganzen Tabellen über die Tabellen-ID (2-stellig) möglich. Ausschluss von Feldern einer ganzen Tabelle möglich über ein ""-"" davor.")>
    <ConfigmanagementSetting>
    Public Property CaseManagementSecondSetOfEyesComplianceFields As New clDBPropertyString("CaseManagementSecondSetOfEyesComplianceFields", "B0802,B0813,B0812,B0806,B0870,B0807,B0804,B0810,   B2802,B2804,B2805")

    ''' <summary>
    ''' This verify variant and both frontdesk variants below pass only a name, so no default is
    ''' given.
    ''' </summary>
    <Category("Vorgangssystem"), Description("Felder bei denen Änderungen im Backoffice erst nach Prüfung im Vorgang in die Datenbank geschrieben werden. Angabe von ganzen Tabellen über die Tabellen-ID (2-stellig) möglich. Ausschluss von Feldern einer ganzen Tabelle möglich über ein ""-"" davor.")>
    <ConfigmanagementSetting>
    Public Property CaseManagementSecondSetOfEyesVerifyFields As New clDBPropertyString("CaseManagementSecondSetOfEyesVerifyFields")

    <Category("Vorgangssystem"), Description("Felder bei denen Änderungen im Frontdesk eine Prüf- und Dokumentationsverpflichtung über Vorgänge erfordern. Angabe von ganzen Tabellen über die Tabellen-ID (2-stellig) möglich. Ausschluss von Feldern einer ganzen Tabelle möglich über ein ""-"" davor.")>
    <ConfigmanagementSetting>
    Public Property CaseManagementFrontdeskSecondSetOfEyesComplianceFields As New clDBPropertyString("CaseManagementFrontdeskSecondSetOfEyesComplianceFields")

    <Category("Vorgangssystem"), Description("Felder bei denen Änderungen im Frontdesk erst nach Prüfung im Vorgang in die Datenbank geschrieben werden. Angabe von ganzen Tabellen über die Tabellen-ID (2-stellig) möglich. Ausschluss von Feldern einer ganzen Tabelle möglich über ein ""-"" davor.")>
    <ConfigmanagementSetting>
    Public Property CaseManagementFrontdeskSecondSetOfEyesVerifyFields As New clDBPropertyString("CaseManagementFrontdeskSecondSetOfEyesVerifyFields")

    ''' <summary>
    ''' Integer hours with a default of 4; according to the description, 0 removes the grace period
    ''' for new records as well.
    ''' </summary>
    <Category("Vorgangssystem"), Description("Anzahl von Stunden innerhalb derer ein neuer Datensatz ohne Prüfpflichten geändert werden darf. (0=auch für neue Datensätze)")>
    <ConfigmanagementSetting>
    Public Property CaseManagementSecondSetOfEyesComplianceNewRecordNotTrackingHours As New clDBPropertyInt("CaseManagementSecondSetOfEyesComplianceNewRecordNotTrackingHours", 4)

    ''' <summary>
    ''' Defaults to the process ID V00000003, which the description names as the standard process.
    ''' </summary>
    <Category("Vorgangssystem"), Description("Prozess ID für den Ablauf der Vorgangsbearbeitung. (Der Standardprozess ist in den Defaulteinstellungen enthalten.)")>
    <ConfigmanagementSetting>
    Public Property CaseManagementProcessID As New clDBPropertyString("CaseManagementProcessID", "V00000003")
#End Region

#Region "Benachrichtigungs-System"

    ''' <summary>
    ''' The default lists nineteen two-character table IDs separated by commas; the description also
    ''' allows semicolons and spaces as separators. Neither notification setting carries
    ''' ConfigmanagementSetting.
    ''' </summary>
    <Category("Benachrichtigungs-System"), Description("Standard Tabellen, bei denen das Benachrichtigungssytem reagieren soll. (Methoden müssen im internen Code definiert sein, Möglich Trenner: "","", "";"", "" """)>
    Public Property NotificationSystemObserverTables As New clDBPropertyString("NotificationSystemObserverTables", "10,20,50,80,B0,21,2A,7C,H0,I0,P0,Q0,Q2,Q3,R0,R2,R7,S0,S3")

    <Category("Benachrichtigungs-System"), Description("Weitere Tabellen, bei denen das Benachrichtigungssytem reagieren soll. (Methoden müssen im internen Code definiert sein, Möglich Trenner: "","", "";"", "" """)>
    Public Property NotificationSystemAdditionalNotificationTables As New clDBPropertyString("NotificationSystemAdditionalNotificationTables")
#End Region

#Region "Vier-Augen-Prinzip"
    ''' <summary>
    ''' SendPayments and TokenSaleJobs use the two-argument constructor with a default of True. The
    ''' other four four-eyes settings pass False plus a third argument of True, whose effect is
    ''' defined inside clDBPropertyBoolean.
    ''' </summary>
    <Category("Vier-Augen-Prinzip"), Description("Aktiviert das 4-Augen-Prinzip beim Versand von Zahlungen.")>
    <ConfigmanagementSetting>
    Public Property SecondSetOfEyesSendPayments As New clDBPropertyBoolean("SecondSetOfEyesSendPayments", True)
    <Category("Vier-Augen-Prinzip"), Description("Aktiviert das 4-Augen-Prinzip bei der Erfassung und Änderung von Bankverbindungen.")>
    <ConfigmanagementSetting>
    Public Property SecondSetOfEyesBankAccounts As New clDBPropertyBoolean("SecondSetOfEyesBankAccounts", False, True)

    <Category("Vier-Augen-Prinzip"), Description("Aktiviert das 4-Augen-Prinzip im Meldewesen.")>
    <ConfigmanagementSetting>
    Public Property SecondSetOfEyesReporting As New clDBPropertyBoolean("SecondSetOfEyesReporting", False, True)

    <Category("Vier-Augen-Prinzip"), Description("Aktiviert das 4-Augen-Prinzip im Risikomanagement.")>
    <ConfigmanagementSetting>
    Public Property SecondSetOfEyesRiskManagement As New clDBPropertyBoolean("SecondSetOfEyesRiskManagement", False, True)

    <Category("Vier-Augen-Prinzip"), Description("Aktiviert das 4-Augen-Prinzip bei Transaktionen in Zeitreihen.")>
    <ConfigmanagementSetting>
    Public Property SecondSetOfEyesTimeSeriesData As New clDBPropertyBoolean("SecondSetOfEyesTimeSeriesData", False, True)

    <Category("Vier-Augen-Prinzip"), Description("Aktiviert das 4-Augen-Prinzip bei der Freigabe von Blockchain-Transaktionen.")>
    <ConfigmanagementSetting>
    Public Property SecondSetOfEyesTokenSaleJobs As New clDBPropertyBoolean("SecondSetOfEyesTokenSaleJobs", True)

#End Region

#Region "Mailversand"
    ''' <summary>
    ''' Defaults to False and has no ConfigmanagementSetting attribute, unlike the four-eyes
    ''' settings above.
    ''' </summary>
    <Category("Mailversand"), Description("Freigabe nach 4-Augen-Prinzip für E-Mails über die Auftragsliste erforderlich")>
    Public Property EmailSpoolerSecondSetOfEyesRequired As New clDBPropertyBoolean("EmailSpoolerSecondSetOfEyesRequired", False)
#End Region

#Region "Zähler"
    ''' <summary>
    ''' Each # is one digit slot, so K##### holds five digits and gives K00001 for the first number,
    ''' as in the description; the literal text Webcounter hands numbering to the web server
    ''' instead.
    ''' </summary>
    <Category("Zähler"), Description("Muster für die automatische Nummernvergabe bei Kunden (z.B. K##### -> K00001). Für die Vergabe der Nummern durch den Webserver bitte ""Webcounter"" angeben.")>
    Public Property CounterPatternKunde As New clDBPropertyString("CounterPatternKunde", "K#####")
    <Category("Zähler"), Description("Muster für die automatische Nummernvergabe bei Mitarbeitern (z.B. VP#### -> VP0001). Für die Vergabe der Nummern durch den Webserver bitte ""Webcounter"" angeben.")>
    Public Property CounterPatternMitarbeiter As New clDBPropertyString("CounterPatternMitarbeiter", "VP####")
    ''' <summary>
    ''' The default V1##### keeps V1 as a literal prefix followed by five digit slots, giving for
    ''' example V100001, which differs from the V###### example in the description.
    ''' </summary>
    <Category("Zähler"), Description("Muster für die automatische Nummernvergabe bei Verträgen (z.B. V###### -> V000001). Für die Vergabe der Nummern durch den Webserver bitte ""Webcounter"" angeben.")>
    Public Property CounterPatternVertrag As New clDBPropertyString("CounterPatternVertrag", "V1#####")
    ''' <summary>
    ''' In 1#### the leading 1 is literal and four slots follow, so values start at 10000, as in the
    ''' description's example.
    ''' </summary>
    <Category("Zähler"), Description("Muster für die automatische Nummernvergabe bei Vorgängen (z.B. 1#### -> 10000). Für die Vergabe der Nummern durch den Webserver bitte ""Webcounter"" angeben.")>
    Public Property CounterPatternCase As New clDBPropertyString("CounterPatternCase", "1####")
    <Category("Zähler"), Description("Liste der Tabellen, bei denen der vorgeschlagene Zählerwert durch den Bearbeiter eingegeben werden kann.")>
    Public Property CounterEditable As New clDBPropertyString("CounterEditable", "*")
    ''' <summary>
    ''' Integer start value of 900000 for the location table counter, kept separate from the
    ''' pattern-based counters above.
    ''' </summary>
    <Category("Zähler"), Description("Startwert des Counters für die Ortetabelle.")>
    Public Property CounterStartT07ID As New clDBPropertyInt("CounterStartT07ID", 900000)


    ''' <summary>
    ''' Marked with DeprecatedSetting as well as ConfigmanagementSetting, and it is the only counter
    ''' setting that carries either attribute.
    ''' </summary>
    <Category("Zähler"), Description("Zusätzliche Zeichen, die bei der ID Vergabe erlaubt sind.")>
    <ConfigmanagementSetting, DeprecatedSetting>
    Public Property AdditionalAllowedIDCharacters As New clDBPropertyString("AdditionalAllowedIDCharacters", "")
#End Region

#Region "Zähler (Web)"
    ''' <summary>
    ''' The web patterns are named after tables T10, T50 and T20, which their descriptions tie to
    ''' customers, staff and contracts, and they use the same # digit-slot notation as the counters
    ''' above.
    ''' </summary>
    <Category("Zähler (Web)"), Description("Muster für die automatische Nummernvergabe im Web bei Kunden (z.B. K1#### -> K10001).")>
    Public Property WebCounterPatternT10 As New clDBPropertyString("WebCounterPatternT10", "")
    <Category("Zähler (Web)"), Description("Muster für die automatische Nummernvergabe im Web bei Mitarbeitern (z.B. VP#### -> VP0001).")>
    Public Property WebCounterPatternT50 As New clDBPropertyString("WebCounterPatternT50", "")
    <Category("Zähler (Web)"), Description("Muster für die automatische Nummernvergabe im Web bei Verträgen (z.B. V###### -> V000001).")>
    Public Property WebCounterPatternT20 As New clDBPropertyString("WebCounterPatternT20", "")
#End Region

#End Region


End Class
