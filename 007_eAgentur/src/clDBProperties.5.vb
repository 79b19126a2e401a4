' Declares part of the clDBProperties settings catalogue: where archived files go and the
' credentials for each archive backend, working paths, options for the commission calculation run,
' options for reminders and processes, and system keys. Most settings are auto-implemented
' properties, each initialized with a clDBProperty* object that receives a storage key and a
' default value; the wrapper class fixes the value's type (string, path, int, double, boolean,
' encrypted, live state). The System.ComponentModel attributes Description, Category and
' PasswordPropertyText supply the help text, grouping and masking a property grid shows, so the
' German descriptions are user-facing. Two properties have hand-written accessors:
' ReminderPriorityColor turns one newline-separated stored string into an array and back, and
' SystemChar swaps any assigned object for a fixed one when the database layer reports
' WebPostgres.
Imports System.ComponentModel
Imports System.Runtime.InteropServices


Partial Public Class clDBProperties

    ''' <summary>
    ''' The key passed to the wrapper matches the property name, and the default "Filesystem"
    ''' selects the local ArchivePath; the other accepted values are the ones listed in the
    ''' description.
    ''' </summary>
    <Description("Standard-Ablageort für neue Zahl-Dateien die archiviert werden  (z.B. Sepa-Dateien). 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv ")> _
    <Category("Pfade")> _
    Public Property PaymentArchiveStorage As New clDBPropertyString("PaymentArchiveStorage", "Filesystem")

    <Description("Standard-Ablageort für neue Belege, die archiviert werden  (z.B. Beleg-Druck mit Archivfunktion, Belege aus Ereignissen). 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv ")> _
    <Category("Pfade")> _
    Public Property ReceiptArchiveStorage As New clDBPropertyString("DefaultArchiveStorage", "ReceiptArchiveStorage")

    ''' <summary>
    ''' Same set of accepted values as PaymentArchiveStorage, but kept under its own key so CMS
    ''' files can go to a different backend.
    ''' </summary>
    <Description("Standard-Ablageort für CMS Dateien die archiviert werden. 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv ")> _
    <Category("Pfade")> _
    Public Property CMSArchiveStorage As New clDBPropertyString("CMSArchiveStorage", "Filesystem")

    <Description("Verzeichnis in dem Dateien liegen die über die Oberfläche archiviert wurden. (z.B. Druck mit Archivfunktion, Dokumente aus Ereignissen)")> _
    <Category("Pfade")> _
    Public Property ArchivePath As New clDBPropertyPath("ArchivePath", "%DataPath%Archive\")
    ''' <summary>
    ''' Empty by default and held in a plain path wrapper, so only the user token and host belong
    ''' here, while the secret goes into the encrypted ArchiveStorageSecret.
    ''' </summary>
    <Description("S3 Storage Path für Dateien (z.B. Druck mit Archivfunktion, Dokumente aus Ereignissen) folgendem Format: s3://USERTOKEN@bucket.s3domain.host.tld. Das S3 Token-Secret wird getrennt in ArchiveStorageSecret festlegt.")> _
    <Category("Pfade")> _
    Public Property ArchivePathS3 As New clDBPropertyPath("ArchivePathS3", "")

    ''' <summary>
    ''' Uses the encrypted string wrapper, and PasswordPropertyText(True) masks the value when it is
    ''' shown in a property grid.
    ''' </summary>
    <Description("Legt das Passwort für z.B. S3 kompatibles Storage fest")> _
    <Category("Pfade")> _
    <PasswordPropertyText(true)> _
    Public Property ArchiveStorageSecret As New clDBEncryptedPropertyString("ArchiveStorageSecret", "")

    ''' <summary>
    ''' The attributes need no trailing underscore because Visual Basic continues the line
    ''' implicitly after an attribute; the key is encrypted and masked like the other secrets.
    ''' </summary>
    <Description("Legt das Passwort für Verschlüsselung der Dateien als AES256-codiertes Zip fest (aktuell nur für S3)")>
    <Category("Pfade")>
    <PasswordPropertyText(true)>
    Public Property ArchiveStorageEncryptionKey As New clDBEncryptedPropertyString("ArchiveStorageEncryptionKey", "")

    ''' <summary>
    ''' The URL holds only the server address; the ELO credentials come from the two settings that
    ''' follow, and the username is stored in plain form while the password is encrypted.
    ''' </summary>
    <Description("Server Url zum elo-IndexServer (Aufbau: http://{URL}:{PORT}/ix-{ArchivName}/  (PORT ist im Standard 9090))")> _
    <Category("Pfade")> _
    Public Property ArchivePathElo As New clDBPropertyPath("ArchivePathElo", "")

    <Description("Legt den Username für ELO fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEloUsername As New clDBPropertyString("ArchiveStorageEloUsername", "")

    <Description("Legt das Passwort für ELO fest")> _
    <Category("Pfade")> _
    <PasswordPropertyText(True)> _
    Public Property ArchiveStorageEloPassword As New clDBEncryptedPropertyString("ArchiveStorageEloPassword", "")

    <Description("Legt den Maskennamen für Default-ELO Dokumente fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEloMaskname As New clDBPropertyString("ArchiveStorageEloMaskname", "Contoso")

    ''' <summary>
    ''' Easy-Archiv settings follow the same pattern as ELO: a URL, a plain username, an encrypted
    ''' password and a default store name, all empty until configured.
    ''' </summary>
    <Description("Server Url zum Easy-Archiv-Server (Aufbau: http://{URL}:{PORT}  (PORT ist im Standard 9443))")> _
    <Category("Pfade")> _
    Public Property ArchivePathEasy As New clDBPropertyPath("ArchivePathEasy", "")

    <Description("Legt den Username für Easy-Archiv fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEasyUsername As New clDBPropertyString("ArchiveStorageEasyUsername", "")

    <Description("Legt das Passwort für Easy-Archiv fest")> _
    <Category("Pfade")> _
    <PasswordPropertyText(True)> _
    Public Property ArchiveStorageEasyPassword As New clDBEncryptedPropertyString("ArchiveStorageEasyPassword", "")

    <Description("Legt den Default-Store für Easy-Archiv fest")> _
    <Category("Pfade")> _
    Public Property ArchiveStorageEasyStore As New clDBPropertyString("ArchiveStorageEasyStore", "")

    ''' <summary>
    ''' The default is built on the %ArchivePath% token, so renaming the ArchivePath key would
    ''' change what this default text refers to.
    ''' </summary>
    <Description("Verzeichnis in dem Dateien liegen die der Scanmanager einlesen soll. ")> _
    <Category("Pfade")> _
    Public Property InboxPath As New clDBPropertyPath("InboxPath", "%ArchivePath%\Inbox\")

    ''' <summary>
    ''' The description is joined with ControlChars.NewLine so the editor shows the allowed file
    ''' endings and sizes on separate lines.
    ''' </summary>
    <Description(
        "Verzeichnis in dem kundenspezifische Icons liegen sollen. " & ControlChars.NewLine &
        "Erlaubte Endungen: jpg, png, bmp" & ControlChars.NewLine &
        "Erlaubte Größe: 16x16, 32x32, 48x48")> _
    <Category("Pfade")> _
    Public Property IconPath As New clDBPropertyPath("IconPath", "")

    ''' <summary>
    ''' Declared as a plain string wrapper rather than a path wrapper, even though its default holds
    ''' an environment-variable token.
    ''' </summary>
    <Description("Ablageort für compilierte DLLs (darf temporär sein)")> _
    <Category("Pfade")> _
    Public Property ScriptCompilerTempDllPath As New clDBPropertyString("ScriptCompilerTempDllPath", "%LOCALAPPDATA%\Contoso")

    ''' <summary>
    ''' Also a plain string wrapper whose default is the %TEMP% token.
    ''' </summary>
    <Description("Ablageort für Temporäre Dateien. Standard: %TEMP%")> _
    <Category("Pfade")> _
    Public Property TemporaryFilesPath As New clDBPropertyString("TemporaryFilesPath", "%TEMP%")

    <Description("Gibt die Art des Abrechnungszeitraumes an.")> _
    <Category("Provisionsabrechnung")> _
    Public Property CalcTerm As New clDBPropertyInt("CalcTerm", 4)
    ''' <summary>
    ''' An integer offset applied to the default billing period; 0 leaves the default period
    ''' unchanged.
    ''' </summary>
    <Description("Verschiebt den Default-Abrechnungszeitraum um n Perioden.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ShiftStartupCalcTerm As New clDBPropertyInt("ShiftStartupCalcTerm", 0)
    <Description("Filter zur Einschränkung der abgerechneten Provisionen, die für die Lizenzierung herangezogen werden sollen.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvisionLicFilter As New clDBPropertyString("ProvisionLicFilter", "34800,>0") 'T48.H4800 > 0
    <Description("Berechnet die USt der Provisionen automatisch anhand der Einstellungen in den Buchungsschluesseln (t52) und dem USt-Haken im jeweiligen Vermittler. Wenn die Option aus ist wird die Einstellung beim Vermittler ignoriert.")> _
    <Category("Provisionsabrechnung")> _
    Public Property AutoCalcVAT As New clDBPropertyBoolean("AutoCalcVAT", False, True)
    ''' <summary>
    ''' Only the values 0, 1 and 2 are described; the integer wrapper does not itself restrict the
    ''' range.
    ''' </summary>
    <Description("Legt die Art der Provisionsabrechnung fest (Vertrags oder sonstige Provisionen). " & ControlChars.NewLine &
    "0 = Alle Provisionen" & ControlChars.NewLine &
    "1 = Vertrags-Provisionen" & ControlChars.NewLine &
    "2 = restliche Provisionen")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvisionWhatToDo As New clDBPropertyInt("ProvisionWhatToDo", 0)

    ''' <summary>
    ''' A live-state wrapper whose value 0 means no run is active; the three settings below record
    ''' the station, start time and CalcTerm of the run.
    ''' </summary>
    <Description("Aktueller Status der Provisionsabrechnung (0 = keine aktuelle Abrechnung)")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvCalcRunning As New clDBPropertyLiveState("ProvCalcRunning", 0)
    ''' <summary>
    ''' WebSynchronize(False) is applied to this and the next two run-tracking settings but not to
    ''' ProvCalcRunning.
    ''' </summary>
    <Description("Auf dieser Station wurde die Provisionsabrechnung gestartet.")> _
    <WebSynchronize(False)> <Category("Provisionsabrechnung")> _
    Public Property ProvCalcStation As New clDBPropertyString("ProvCalcStation", "")
    ''' <summary>
    ''' Defaults to Nothing instead of an empty string, unlike ProvCalcStation.
    ''' </summary>
    <Description("Die Provisionsabrechnung wurde zu diesem Zeitpunkt gestartet.")> _
    <WebSynchronize(False)> <Category("Provisionsabrechnung")> _
    Public Property ProvCalcStart As New clDBPropertyString("ProvCalcStart", Nothing)
    <Description("Die Provisionsabrechnung wurde mit diesem CalcTerm gestartet.")> _
    <WebSynchronize(False)> <Category("Provisionsabrechnung")> _
    Public Property ProvCalcCalcTerm As New clDBPropertyString("ProvCalcCalcTerm", Nothing)

    ''' <summary>
    ''' Number of decimals for booked commission transactions, kept separate from the calculation
    ''' precision below so the two can differ.
    ''' </summary>
    <Description("Gibt die Anzahl der Nachkommastellen der Provisionsbuchungen an.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvTransactionDecimalPlaces As New clDBPropertyInt("ProvTransactionDecimalPlaces", 2)
    <Description("Gibt die Anzahl der Nachkommastellen bei der Provisionsberechnung an.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvisionDecimalPlaces As New clDBPropertyInt("ProvisionDecimalPlaces", 2)
    ''' <summary>
    ''' Defaults to 8 threads for commission calculation, while FondsCalcMaxThreads for values
    ''' defaults to 4.
    ''' </summary>
    <Description("Maximale Anzahl von parallelen Threads bei der Berechnung der Provision.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvCalcMaxThreads As New clDBPropertyInt("ProvCalcMaxThreads", 8)
    <Description("Fügt bei einem Provisionsabrechnungslauf automatisch (es kommt eine Nachfrage) die Provisionsansprüche ein falls der Vertrag noch keine hat.")> _
    <Category("Provisionsabrechnung")> _
    Public Property AutoInsertProvision As New clDBPropertyBoolean("AutoInsertProvision", True)

    <Description("Erzwingt die richtige Auswahl des Zielkontos bei Provisionszahlungen durch die Überprüfung der Kontowährung mit der Auszahlungswährung.")> _
    <Category("Provisionsabrechnung")> _
    Public Property ProvPayoutCurrencyMustMatchAccountCurrency As New clDBPropertyBoolean("ProvPayoutCurrencyMustMatchAccountCurrency", False)

    ''' <summary>
    ''' Carries the DeprecatedSetting and ConfigmanagementSetting attributes in addition to the
    ''' usual description and category.
    ''' </summary>
    <Description("Erlaubt das Filtern auf Transaktionsnummern im Belegdruckdialog der Provision.")> _
    <Category("Provisionsabrechnung")>
    <DeprecatedSetting>
    <ConfigmanagementSetting>
    Public Property EnableTransactionFilterForProvPrintOut As New clDBPropertyBoolean("EnableTransactionFilterForProvPrintOut", False)

    <Description("Maximale Anzahl von parallelen Threads bei Berechnungungen und Werte.")> _
    <Category("Berechnungen und Werte")> _
    Public Property FondsCalcMaxThreads As New clDBPropertyInt("FondsCalcMaxThreads", 4)

    <Description("Zeigt eine vereinfachte und damit schnellere Buchungsliste im Berechnungsdialog an.")> _
    <Category("Berechnungen und Werte")> _
    Public Property SimpleCalculationResults As New clDBPropertyBoolean("SimpleCalculationResults", False)

    ''' <summary>
    ''' A double, so fractional day counts can be stored; the default is 2 days before the due date.
    ''' </summary>
    <Description("Gibt an, wieviele Tage vor Fälligkeit ein Wiedervorlage-Datensatz in der Einstellung 'fällig' angezeigt werden soll")> _
    <Category("Prozesse")> _
    Public Property ReminderDueLeadTime As New clDBPropertyDouble("ReminderDueLeadTime", 2)

    <Description("Gibt an, ob geöffnete Wiedervorlagen beim Datensatzwechsel im Hauptfenster automatisch geschlossen werden")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageEditAutoClose As New clDBPropertyBoolean("WiedervorlageEditAutoClose", True)

    ''' <summary>
    ''' Has no initializer of its own; it exposes the string held in _ReminderPriorityColor as one
    ''' array entry per line, each in the form "priority,hexcolor".
    ''' </summary>
    <Description("Gibt an, mit welcher Hintergrundfarbe Wiedervorlagen(abhängig der Priorität) in der Wiedervorlageliste angezeigt werden." & vbNewLine & _
    "Schreibweise: Priority,HexColor (1,FF0000)")>
    <Category("Prozesse")> _
    Public Property ReminderPriorityColor As String()
        Get
            ' Splitting on vbNewLine with RemoveEmptyEntries drops blank lines, e.g. a stored
            ' "1,FF0000" + vbNewLine + vbNewLine + "2,00FF00" reads back as {"1,FF0000",
            ' "2,00FF00"}.
            Return _ReminderPriorityColor.Value.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            ' Joining with vbNewLine is the reverse of the getter; an entry that itself contains a
            ' line break is read back as two entries, and passing Nothing makes String.Join throw
            ' ArgumentNullException.
            _ReminderPriorityColor.Value = String.Join(vbNewLine, value)
        End Set
    End Property
    ''' <summary>
    ''' The show flag and the interval in the next setting work together; the interval defaults to
    ''' 5.
    ''' </summary>
    <Description("Gibt an, ob ein Erinnerungsfenster die aktuellen Wiedervorlagen anzeigen soll")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageErinnerungsPopUp As New clDBPropertyBoolean("WiedervorlageErinnerungsPopUp", False) 'b
    <Description("Gibt an, in welchem Abstand das WiedervorlagePopUp angezeigt werden soll, wenn wiedervorlagen vorhanden sind.")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageErinnerungsPopUpTimerIntervall As New clDBPropertyInt("WiedervorlageErinnerungsPopUpTimerIntervall", 5) 'i
    ''' <summary>
    ''' The list and sidebar limits default to 9 and are set independently.
    ''' </summary>
    <Description("Die maximale Priorität, bis zu der Wiedervorlagen in der Wiedervorlageliste angezeigt werden. Default: 9")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageMaxDisplayPriorityList As New clDBPropertyInt("WiedervorlageMaxDisplayPriorityList", 9) 'i
    <Description("Die maximale Priorität, bis zu der Wiedervorlagen in der Wiedervorlageseitenleiste angezeigt werden. Es werden immer alle Wiedervorlagen aus der Wiedervorlageliste angezeigt. Default: 9")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageMaxDisplayPriorityToolbar As New clDBPropertyInt("WiedervorlageMaxDisplayPriorityToolbar", 9) 'i
    <Description("Gibt an, ob Wiedervorlagen/Prozesse von verlinkten Datensätzen mit angezeigt werden. Default: true")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageShowProzessesFromLinkedData As New clDBPropertyBoolean("WiedervorlageShowProzessesFromLinkedData", True) 'b
    ''' <summary>
    ''' Empty by default; the filter text is kept as a plain string.
    ''' </summary>
    <Description("DOM-Filter für die Prozesse, die in der Prozesssteuerung angezeigt werden")> _
    <Category("Prozesse")> _
    Public Property WiedervorlageSteuerungProzessFilterCondition As New clDBPropertyString("WiedervorlageSteuerungProzessFilterCondition", "")

    <Description("Passwort für den Zugang zum Contoso Webserver. Diese Daten werden ausschließlich von Contoso vergeben.")> _
    <PasswordPropertyText(True)> _
    <Category("System")> _
    Public Property PWD As New clDBEncryptedPropertyString("PWD", "test")
    <Description("Benutzername für den Zugang zum Contoso Webserver. Diese Daten werden ausschließlich von Contoso vergeben.")> _
    <Category("System")> _
    Public Property UID As New clDBPropertyStringProtected("UID", "test")

    ''' <summary>
    ''' Has an explicit setter so that the assigned object can be replaced depending on the database
    ''' layer in use.
    ''' </summary>
    <Description("Kennzeichen für die jeweilige Kundendatenbank. Steuert die Trennung bei mehreren Standorten.")> _
    <Category("System")> _
    Public Property SystemChar As clDBPropertyString
        Get
            Return _SystemChar
        End Get
        Set(value As clDBPropertyString)
            ' When WebPostgres() reports False, the caller's object is stored unchanged and the
            ' setter returns early.
            If Not mdGlobals.DBLayer.WebPostgres() Then
                _SystemChar = value
                Return
            End If
            ' Under WebPostgres the passed value is discarded and a fresh wrapper with key
            ' "SystemChar" and default "Y" is stored instead, so every assignment there ends with
            ' that same fixed object.
            _SystemChar = New clDBPropertyString("SystemChar", "Y")
        End Set
    End Property

    ''' <summary>
    ''' Uses its own clMasterKeyEntry type and takes only a key name, with no default value
    ''' argument.
    ''' </summary>
    <Description("Masterkey für die Ver-/Entschlüsselung von gespeicherten Passwörtern.")> _
    <PasswordPropertyText(True)> _
    <Category("System")> _
    Public Property MasterKey As New clMasterKeyEntry("MasterKey")

    ''' <summary>
    ''' Declared Friend with no Description, so it can only be reached from inside this assembly; it
    ''' is stored encrypted and masked.
    ''' </summary>
    <PasswordPropertyText(True)> _
    <Category("System")> _
    Friend Property MasterKeyCheck As New clDBEncryptedPropertyString("MasterKeyCheck", "")

    <Description("Prefix, das vor jedem neu angelegte Produkt stehen muss.")> _
    <Category("System")> _
    Public Property ProductNamePrefix As New clDBPropertyString("ProductNamePrefix", "")

    ''' <summary>
    ''' LicenseKey and the LicenseData setting below share the same description but are stored under
    ''' separate keys as plain strings.
    ''' </summary>
    <Description("Lizenzdaten für den Betrieb der Software.")> _
    <Category("System")> _
    Public Property LicenseKey As New clDBPropertyString("LicenseKey", "")
    <Description("Lizenzdaten für den Betrieb der Software.")> _
    <Category("System")> _
    Public Property LicenseData As New clDBPropertyString("LicenseData", "")


End Class
