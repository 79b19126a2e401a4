Imports System.ComponentModel
Imports System.Runtime.InteropServices


Partial Public Class clDBProperties

    ''' <summary>
    ''' The accepted keys are 'Filesystem', 'S3', 'ELO' and 'EASY'. Each key pairs with its own path
    ''' and credential settings below: ArchivePath, ArchivePathS3, ArchivePathElo or
    ''' ArchivePathEasy.
    ''' </summary>
    <Description("Standard-Ablageort für neue Zahl-Dateien die archiviert werden  (z.B. Sepa-Dateien). 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv ")> _
    <Category("Pfade")> _
    Public Property PaymentArchiveStorage As clDBPropertyString

    <Description("Standard-Ablageort für neue Belege, die archiviert werden  (z.B. Beleg-Druck mit Archivfunktion, Belege aus Ereignissen). 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv ")> _
    <Category("Pfade")> _
    Public Property ReceiptArchiveStorage As clDBPropertyString

    <Description("Standard-Ablageort für CMS Dateien die archiviert werden. 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv ")> _
    <Category("Pfade")> _
    Public Property CMSArchiveStorage As clDBPropertyString

    <Description("Verzeichnis in dem Dateien liegen die über die Oberfläche archiviert wurden. (z.B. Druck mit Archivfunktion, Dokumente aus Ereignissen)")> _
    <Category("Pfade")> _
    Public Property ArchivePath As clDBPropertyPath
    ''' <summary>
    ''' The URL carries only the user token. The secret belongs in ArchiveStorageSecret, so it does
    ''' not appear in the path text.
    ''' </summary>
    <Description("S3 Storage Path für Dateien (z.B. Druck mit Archivfunktion, Dokumente aus Ereignissen) folgendem Format: s3://USERTOKEN@bucket.s3domain.host.tld. Das S3 Token-Secret wird getrennt in ArchiveStorageSecret festlegt.")> _
    <Category("Pfade")> _
    Public Property ArchivePathS3 As clDBPropertyPath

    ''' <summary>
    ''' PasswordPropertyText masks the value in the property grid. The value is also typed as an
    ''' encrypted string rather than a plain one.
    ''' </summary>
    <Description("Legt das Passwort für z.B. S3 kompatibles Storage fest")> _
    <Category("Pfade")> _
    <PasswordPropertyText(true)> _
    Public Property ArchiveStorageSecret As clDBEncryptedPropertyString

    ''' <summary>
    ''' Per its description, this key applies only to S3 storage. The Filesystem, ELO and EASY
    ''' settings have no matching key.
    ''' </summary>
    <Description("Legt das Passwort für Verschlüsselung der Dateien als AES256-codiertes Zip fest (aktuell nur für S3)")>
    <Category("Pfade")>
    <PasswordPropertyText(true)>
    Public Property ArchiveStorageEncryptionKey As clDBEncryptedPropertyString

    <Description("Server Url zum elo-IndexServer (Aufbau: http://{URL}:{PORT}/ix-{ArchivName}/  (PORT ist im Standard 9090))")> _
    <Category("Pfade")> _
    Public Property ArchivePathElo As clDBPropertyPath

    <Description("Legt den Username für ELO fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEloUsername As clDBPropertyString

    <Description("Legt das Passwort für ELO fest")> _
    <Category("Pfade")> _
    <PasswordPropertyText(True)> _
    Public Property ArchiveStorageEloPassword As clDBEncryptedPropertyString

    <Description("Legt den Maskennamen für Default-ELO Dokumente fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEloMaskname As clDBPropertyString

    <Description("Server Url zum Easy-Archiv-Server (Aufbau: http://{URL}:{PORT}  (PORT ist im Standard 9443))")> _
    <Category("Pfade")> _
    Public Property ArchivePathEasy As clDBPropertyPath

    <Description("Legt den Username für Easy-Archiv fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEasyUsername As clDBPropertyString

    <Description("Legt das Passwort für Easy-Archiv fest")> _
    <Category("Pfade")> _
    <PasswordPropertyText(True)> _
    Public Property ArchiveStorageEasyPassword As clDBEncryptedPropertyString

    <Description("Legt den Default-Store für Easy-Archiv fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEasyStore As clDBPropertyString

    <Description("Verzeichnis in dem Dateien liegen die der Scanmanager einlesen soll. ")> _
    <Category("Pfade")> _
    Public Property InboxPath As clDBPropertyPath

    <Description(
        "Verzeichnis in dem kundenspezifische Icons liegen sollen. " & ControlChars.NewLine &
        "Erlaubte Endungen: jpg, png, bmp" & ControlChars.NewLine &
        "Erlaubte Größe: 16x16, 32x32, 48x48")> _
    <Category("Pfade")> _
    Public Property IconPath As clDBPropertyPath

    <Description("Ablageort für compilierte DLLs (darf temporär sein)")> _
    <Category("Pfade")> _
    Public Property ScriptCompilerTempDllPath As clDBPropertyString

    <Description("Ablageort für Temporäre Dateien. Standard: %TEMP%")> _
    <Category("Pfade")> _
    Public Property TemporaryFilesPath As clDBPropertyString

    <Description("Gibt die Art des Abrechnungszeitraumes an.")> _
    <Category("Provisionsabrechnung")> _
    Public Property CalcTerm As clDBPropertyInt
    <Description("Verschiebt den Default-Abrechnungszeitraum um n Perioden.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ShiftStartupCalcTerm As clDBPropertyInt
    <Description("Filter zur Einschränkung der abgerechneten Provisionen, die für die Lizenzierung herangezogen werden sollen.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvisionLicFilter As clDBPropertyString
    <Description("Berechnet die USt der Provisionen automatisch anhand der Einstellungen in den Buchungsschluesseln (t52) und dem USt-Haken im jeweiligen Vermittler. Wenn die Option aus ist wird die Einstellung beim Vermittler ignoriert.")> _
    <Category("Provisionsabrechnung")> _
    Public Property AutoCalcVAT As clDBPropertyBoolean
    ''' <summary>
    ''' Only 0, 1 and 2 are described. Keep this list in step with any code that switches on the
    ''' value.
    ''' </summary>
    <Description("Legt die Art der Provisionsabrechnung fest (Vertrags oder sonstige Provisionen). " & ControlChars.NewLine &
    "0 = Alle Provisionen" & ControlChars.NewLine &
    "1 = Vertrags-Provisionen" & ControlChars.NewLine &
    "2 = restliche Provisionen")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvisionWhatToDo As clDBPropertyInt

    ''' <summary>
    ''' The three ProvCalc settings below describe the run this state refers to. Unlike this one,
    ''' they are marked WebSynchronize(False).
    ''' </summary>
    <Description("Aktueller Status der Provisionsabrechnung (0 = keine aktuelle Abrechnung)")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvCalcRunning As clDBPropertyLiveState
    <Description("Auf dieser Station wurde die Provisionsabrechnung gestartet.")> _
    <WebSynchronize(False)> <Category("Provisionsabrechnung")> _
    Public Property ProvCalcStation As clDBPropertyString
    <Description("Die Provisionsabrechnung wurde zu diesem Zeitpunkt gestartet.")> _
    <WebSynchronize(False)> <Category("Provisionsabrechnung")> _
    Public Property ProvCalcStart As clDBPropertyString
    <Description("Die Provisionsabrechnung wurde mit diesem CalcTerm gestartet.")> _
    <WebSynchronize(False)> <Category("Provisionsabrechnung")> _
    Public Property ProvCalcCalcTerm As clDBPropertyString

    <Description("Gibt die Anzahl der Nachkommastellen der Provisionsbuchungen an.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvTransactionDecimalPlaces As clDBPropertyInt
    <Description("Gibt die Anzahl der Nachkommastellen bei der Provisionsberechnung an.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvisionDecimalPlaces As clDBPropertyInt
    <Description("Maximale Anzahl von parallelen Threads bei der Berechnung der Provision.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvCalcMaxThreads As clDBPropertyInt
    <Description("Fügt bei einem Provisionsabrechnungslauf automatisch (es kommt eine Nachfrage) die Provisionsansprüche ein falls der Vertrag noch keine hat.")> _
    <Category("Provisionsabrechnung")> _
    Public Property AutoInsertProvision As clDBPropertyBoolean

    <Description("Erzwingt die richtige Auswahl des Zielkontos bei Provisionszahlungen durch die Überprüfung der Kontowährung mit der Auszahlungswährung.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvPayoutCurrencyMustMatchAccountCurrency As clDBPropertyBoolean

    ''' <summary>
    ''' Marked both as deprecated and as config-management setting. Keep both attributes if the
    ''' description is changed.
    ''' </summary>
    <Description("Erlaubt das Filtern auf Transaktionsnummern im Belegdruckdialog der Provision.")> _
    <Category("Provisionsabrechnung")>
    <DeprecatedSetting>
    <ConfigmanagementSetting>
    Public Property EnableTransactionFilterForProvPrintOut As clDBPropertyBoolean

    <Description("Maximale Anzahl von parallelen Threads bei Berechnungungen und Werte.")> _
    <Category("Berechnungen und Werte")> _
    Public Property FondsCalcMaxThreads As clDBPropertyInt

    <Description("Zeigt eine vereinfachte und damit schnellere Buchungsliste im Berechnungsdialog an.")> _
    <Category("Berechnungen und Werte")> _
    Public Property SimpleCalculationResults As clDBPropertyBoolean

    <Description("Gibt an, wieviele Tage vor Fälligkeit ein Wiedervorlage-Datensatz in der Einstellung 'fällig' angezeigt werden soll")> _
    <Category("Prozesse")> _
    Public Property ReminderDueLeadTime As clDBPropertyDouble

    <Description("Gibt an, ob geöffnete Wiedervorlagen beim Datensatzwechsel im Hauptfenster automatisch geschlossen werden")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageEditAutoClose As clDBPropertyBoolean

    <Description("Gibt an, mit welcher Hintergrundfarbe Wiedervorlagen(abhängig der Priorität) in der Wiedervorlageliste angezeigt werden." & vbNewLine & _
    "Schreibweise: Priority,HexColor (1,FF0000)")>
    <Category("Prozesse")> _
    Public Property ReminderPriorityColor As String()
        Get
            ' The stored text keeps one "Priority,HexColor" entry per line. Blank lines are
            ' dropped, so "1,FF0000" + NewLine + NewLine + "2,00FF00" yields two entries. An empty
            ' stored value yields an empty array.
            Return _ReminderPriorityColor.Value.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            ' This is the inverse of the getter. An entry that itself contains a line break comes
            ' back as separate entries, and blank entries vanish on the next read. An empty array
            ' stores an empty string.
            _ReminderPriorityColor.Value = String.Join(vbNewLine, value)
        End Set
    End Property
    <Description("Gibt an, ob ein Erinnerungsfenster die aktuellen Wiedervorlagen anzeigen soll")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageErinnerungsPopUp As clDBPropertyBoolean
    <Description("Gibt an, in welchem Abstand das WiedervorlagePopUp angezeigt werden soll, wenn wiedervorlagen vorhanden sind.")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageErinnerungsPopUpTimerIntervall As clDBPropertyInt
    ''' <summary>
    ''' The toolbar limit further down does not narrow this list. Entries shown here are always
    ''' shown in the sidebar too.
    ''' </summary>
    <Description("Die maximale Priorität, bis zu der Wiedervorlagen in der Wiedervorlageliste angezeigt werden. Default: 9")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageMaxDisplayPriorityList As clDBPropertyInt
    <Description("Die maximale Priorität, bis zu der Wiedervorlagen in der Wiedervorlageseitenleiste angezeigt werden. Es werden immer alle Wiedervorlagen aus der Wiedervorlageliste angezeigt. Default: 9")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageMaxDisplayPriorityToolbar As clDBPropertyInt
    <Description("Gibt an, ob Wiedervorlagen/Prozesse von verlinkten Datensätzen mit angezeigt werden. Default: true")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageShowProzessesFromLinkedData As clDBPropertyBoolean
    <Description("DOM-Filter für die Prozesse, die in der Prozesssteuerung angezeigt werden")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageSteuerungProzessFilterCondition As clDBPropertyString

    <Description("Passwort für den Zugang zum Contoso Webserver. Diese Daten werden ausschließlich von Contoso vergeben.")> _
    <PasswordPropertyText(True)> _
    <Category("System")> _
    Public Property PWD As clDBEncryptedPropertyString
    <Description("Benutzername für den Zugang zum Contoso Webserver. Diese Daten werden ausschließlich von Contoso vergeben.")> _
    <Category("System")> _
    Public Property UID As clDBPropertyStringProtected

    ''' <summary>
    ''' Changing this value affects which site's data the database separates. Under WebPostgres the
    ''' setter below replaces it anyway.
    ''' </summary>
    <Description("Kennzeichen für die jeweilige Kundendatenbank. Steuert die Trennung bei mehreren Standorten.")> _
    <Category("System")> _
    Public Property SystemChar As clDBPropertyString
        Get
            Return _SystemChar
        End Get
        Set(value As clDBPropertyString)
            ' When DBLayer.WebPostgres() is true, the assigned value is always discarded. Code
            ' that sets SystemChar must not expect its own value to be read back in that mode.
            If Not mdGlobals.DBLayer.WebPostgres() Then
                _SystemChar = value
                Return
            End If
            ' A fresh wrapper is built on every set, so any earlier instance held elsewhere is no
            ' longer the one this property returns.
            _SystemChar = New clDBPropertyString("SystemChar", "Y")
        End Set
    End Property

    <Description("Masterkey für die Ver-/Entschlüsselung von gespeicherten Passwörtern.")> _
    <PasswordPropertyText(True)> _
    <Category("System")> _
    Public Property MasterKey As clMasterKeyEntry

    ''' <summary>
    ''' This property is Friend rather than Public, unlike the other System settings, and carries no
    ''' Description.
    ''' </summary>
    <PasswordPropertyText(True)> _
    <Category("System")> _
    Friend Property MasterKeyCheck As clDBEncryptedPropertyString

    <Description("Prefix, das vor jedem neu angelegte Produkt stehen muss.")> _
    <Category("System")> _
    Public Property ProductNamePrefix As clDBPropertyString

    <Description("Lizenzdaten für den Betrieb der Software.")> _
    <Category("System")> _
    Public Property LicenseKey As clDBPropertyString
    <Description("Lizenzdaten für den Betrieb der Software.")> _
    <Category("System")> _
    Public Property LicenseData As clDBPropertyString


End Class
