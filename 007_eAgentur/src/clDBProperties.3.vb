' Exposes printing, e-letter, payment-export and import settings as properties on the partial
' class clDBProperties. Each setting is backed by a clDBProperty* object that carries a storage
' key and a default value. The Category, Description, TypeConverter and Editor attributes from
' System.ComponentModel control how a property grid groups, explains and edits each setting. Some
' wrapper properties convert between the grid's type and the stored value: enums are stored as
' their names, and the e-letter password is stored encrypted behind a marker prefix. Changes to
' the e-letter provider or account also reset the shared clEBriefBase instance.
Imports System.ComponentModel
Imports eAgentur.Net.BankTools
Imports Veldevik.Syntax
Imports eAgentur.Net.Tools.clStringExtensions.clExtendedStringCommands.enREMatchOptions
Imports eAgentur.Net.Tools.clStringExtensions
Imports mimevel.apiclient

Partial Public Class clDBProperties
#Region "Druck - Properties"
    ''' <summary>
    ''' The constructor takes the storage key first and the default second. With False, the e-mail
    ''' cover letter is not archived alongside the PDF until the setting is enabled.
    ''' </summary>
    <Category("Druck")>
    <Description("E-Mail-Anschreiben zu Wunschversand=E-Mail inklusive Anhang zusätzlich zum PDF archivieren.")>
    Public Property ArchiveDesiredShippingTypeEmailsToo As New clDBPropertyBoolean("ArchiveDesiredShippingTypeEmailsToo", False)

    ''' <summary>
    ''' An integer shown through a list converter: the grid offers named choices, but an Integer is
    ''' what gets stored.
    ''' </summary>
    <Category("Druck")>
    <Description("Standard-Wunschversandart wenn nichts anderes in der Adresse hinterlegt ist")>
    <TypeConverter(GetType(WunschversandartListPropertyConverter))>
    Public Property DefaultDesiredShippingType As Integer
        Get
            ' Passes the backing value straight through, with no range check, so any integer
            ' assigned in code is stored and returned unchanged.
            Return _DefaultDesiredShippingType.Value
        End Get
        Set(value As Integer)
            _DefaultDesiredShippingType.Value = value
        End Set
    End Property

    ''' <summary>
    ''' The printer name comes from the same printer list converter used for internal mail, so both
    ''' settings offer the same choices.
    ''' </summary>
    <Category("Druck")>
    <Description("Drucker, der bei Wunschversandart 'Post' verwendet wird.")>
    <TypeConverter(GetType(AvailableIxbeRenPrintersListPropertyConverter))>
    Public Property DesiredShippingTypePostalLetterPrinter As String
        Get
            ' Converts the backing value to text so the grid and callers always receive a String.
            Return _DesiredShippingTypePostalLetterPrinter.Value.ToString()
        End Get
        Set(value As String)
            _DesiredShippingTypePostalLetterPrinter.Value = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Works like the postal printer setting but is stored under a separate backing setting, so the
    ''' two can name different printers.
    ''' </summary>
    <Category("Druck")>
    <Description("Drucker, der bei Wunschversandart 'Hauspost' verwendet wird.")>
    <TypeConverter(GetType(AvailableIxbeRenPrintersListPropertyConverter))>
    Public Property DesiredShippingTypeInternalLettersPrinter As String
        Get
            Return _DesiredShippingTypeInternalLettersPrinter.Value.ToString()
        End Get
        Set(value As String)
            _DesiredShippingTypeInternalLettersPrinter.Value = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Carries the ConfigmanagementSetting marker attribute, and its constructor takes a third
    ''' Boolean after the default True; that argument's meaning is defined in clDBPropertyBoolean.
    ''' </summary>
    <Category("Druck")>
    <Description("Drucker eService Upload ist in der Drucker-Auswahlbox und Option PDF Upload in Vermittler Posteingang beim Belegdruck für Provisionen.")>
    <clDBProperties.ConfigmanagementSetting>
    Public Property EServiceUploadPrinter As New clDBPropertyBoolean("EServiceUploadPrinter", True, False)

    ''' <summary>
    ''' Caps the number of cached stationery entries; the default is 5.
    ''' </summary>
    <Category("Druck")>
    <Description("Maximale Anzahl an Briefpapieren die gecached werden.")>
    Public Property MaxStationaryCacheEntries As New clDBPropertyInt("MaxStationaryCacheEntries", 5)
    ''' <summary>
    ''' The value is a semicolon-separated list of Key:Value pairs. Each doubled quote in the VB
    ''' literal becomes one quote character, so the stored default ends with Text:"KOPIE". The
    ''' default position (13,148) differs from the example in the description.
    ''' </summary>
    <Category("Druck")>
    <Description("Einstellung für Wasserzeichen bei Kopieschreiben. Beispiel: Position:(100,150);Angle:90;Alignment:Centered;Color:#ff0000;Font:Arial Bold,14;Text:""KOPIE""")>
    Public Property CCWatermarkSettings As New clDBPropertyString("CCWatermarkSettings", "Position:(13,148);Angle:90;Alignment:Centered;Color:#ff0000;Font:Arial Bold,14;Text:""KOPIE""")

    ''' <summary>
    ''' Defaults to True, so copy letters open together with the main documents whenever opening was
    ''' requested at print time.
    ''' </summary>
    <Category("Druck")>
    <Description("Öffnet auch die Kopieschreiben wenn beim Druck angegegeben wurde, dass die erzeugten Dokumente geöffnet werden sollen")>
    Public Property OpenCCReportResult As New clDBPropertyBoolean("OpenCCReportResult", True)

    ''' <summary>
    ''' The default comes from calling GenerateRandomPassword when the property initializer runs, so
    ''' each new clDBProperties instance may get a different default. PasswordPropertyText masks the
    ''' value in the grid.
    ''' </summary>
    <Category("Druck")>
    <Description("PDF-Berichte mit dem angegebenen Passwort schützen wenn es im Pdf-Bericht aktiviert ist")>
    <PasswordPropertyText(True)>
    Public Property PdfProtectionPassword As New clDBPropertyString("PdfProtectionPassword", GenerateRandomPassword(8, 3, 1, 0, Nothing))

    ''' <summary>
    ''' Defaults to True, so the warning is shown unless it is switched off.
    ''' </summary>
    <Category("Druck")>
    <Description("Warnung in Druckvorschau anzeigen, wenn sich der aktive Datensatz seit der Berichtserstellung geändert hat um Fehlarchivierung zu vermeiden")>
    Public Property ShowPrintPreviewWarningWhenActiveRecordChanged As New clDBPropertyBoolean("ShowPrintPreviewWarningWhenActiveRecordChanged", True)

    ''' <summary>
    ''' Defaults to False, so report runs in the preview are not blocked unless this is enabled.
    ''' </summary>
    <Category("Druck")>
    <Description("Berichtserstellung in der Druckvorschau verhindern wenn kein passender Datensatz aktiv ist")>
    Public Property PreventPrintPreviewReportRunWithoutMatchingSelectedRecord As New clDBPropertyBoolean("PreventPrintPreviewReportRunWithoutMatchingSelectedRecord", False)

    ''' <summary>
    ''' Defaults to False, so an export error such as a bad e-mail address aborts the mass run
    ''' unless this is enabled.
    ''' </summary>
    <Category("Druck")>
    <Description("Verhalten bei bestimmten Export-Fehlern in Massenläufen, z.B. Fehler in der E-Mail-Adresse. Wenn aktiviert, wird der Massenlauf nicht abgebrochen sondern nur ein Logeintrag in die Spooltabelle geschrieben")>
    Public Property MassActionIgnoreSendEMailErrors As New clDBPropertyBoolean("MassActionIgnoreSendEMailErrors", False)

    <Category("Druck")>
    <Description("Fehler bei der E-Mail-Berichtserstellung in Massenläufen ignorieren. Wenn aktiviert, wird der Massenlauf nicht abgebrochen sondern nur ein Logeintrag in die Spooltabelle geschrieben")>
    Public Property MassActionCreateEMailFromReportContinueOnError As New clDBPropertyBoolean("MassActionIgnoreSendEMailErrors", False)

    ''' <summary>
    ''' An enum setting that is stored as text and converted back through
    ''' clPrintJob.DistributionLockTypeConverter.
    ''' </summary>
    <Category("Druck")>
    <Description("Aktion bei AD_VersandSperre=true. Mögliche Werte: Error/Abbruch=Druck verhindern, Continue/Weiter=Druck wird ausgeführt, Aufbewahren/Collect=Datei ins Archiv Schreiben, aber nicht versenden")>
    <TypeConverter(GetType(clPrintJob.DistributionLockTypeConverter))>
    Public Property DistributionLockAction As clPrintJob.enDistributionLockAction
        Get
            ' Reads the stored text and maps it through the converter's shared Instance. The
            ' stored string must therefore be a name the converter recognises.
            Return clPrintJob.DistributionLockTypeConverter.Instance.ValueFromString(_DistributionLockAction.StringValue)
        End Get
        Set(value As clPrintJob.enDistributionLockAction)
            ' Stores the enum member's name rather than its number, so the saved value is text
            ' that the getter maps back through the converter.
            _DistributionLockAction.Value = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' The default is an empty ID; according to the description, no process is then started when a
    ''' content attachment cannot be found.
    ''' </summary>
    <Category("Druck")>
    <Description("Prozess der gestartet wird, wenn ein Berichtsanhang aus dem Content-System nicht gefunden werden kann. Ist die ID leer, wird nicht angezeigt, wenn ein Anhang aus dem Content-System nicht mitgeschickt werden kann.")>
    Public Property ContentAttachmentNotFoundProcessID As New clDBPropertyString("ContentAttachmentNotFoundProcessID", "")

    ''' <summary>
    ''' 60 * 60 = 3600 seconds, which is the 60 minutes named in the description.
    ''' </summary>
    <Category("Druck")>
    <Description("Zeitabstand in Sekunden zwischen dem Druck und der Veröffentlichung im Portal Posteingang (Standardwert: 60 min) (Diese Einstellung findet nur in Produktivumgebungen Anwendung)")>
    Public Property PostBoxPublishDelay As New clDBPropertyInt("PostBoxPublishDelay", 60 * 60) 'Delay in sekunden

#End Region

#Region "E-Brief - Properties"
    ''' <summary>
    ''' The provider name is picked from the list supplied by
    ''' clEBriefBase.PropertyGridProviderTypeConverter and is stored as a plain string.
    ''' </summary>
    <Category("E-Brief")>
    <Description("Gibt den Providertyp an (WIVA; ELREMEX; E-POST; BC DirectGroup;Göbel und Lenze;DATEV-Print;Export PDFs to Folder)")>
    <TypeConverter(GetType(clEBriefBase.PropertyGridProviderTypeConverter))>
    Public Property EBriefProvider As String
        Get
            Return _EBriefProvider.Value
        End Get
        Set
            ' Clears the shared clEBriefBase instance only when the provider actually changes, so
            ' assigning the same name again keeps the existing instance.
            If _EBriefProvider.Value <> Value Then
                clEBriefBase.ClearInstance()
            End If
            ' Storing happens after the clear, so both the clear and the new value follow from a
            ' single assignment.
            _EBriefProvider.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Edited through EBriefAccountEditor; for the folder-export provider, the value is a path
    ''' rather than a login.
    ''' </summary>
    <Category("E-Brief")>
    <Description("Login beim ausgewählten E-Brief-Dienstleister, bzw. Pfad bei Export PDFs to Folder")>
    <Editor(GetType(EBriefAccountEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property EBriefProviderAccount As String
        Get
            Return _EBriefProviderAccount.Value
        End Get
        Set(value As String)
            ' Follows the same rule as EBriefProvider: a differing account resets the shared
            ' clEBriefBase instance, and an identical one leaves it alone.
            If _EBriefProviderAccount.Value <> value Then
                clEBriefBase.ClearInstance()
            End If
            _EBriefProviderAccount.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Passwort für den angegebenen E-Brief-Provider-Account
    ''' </summary>
    <Category("E-Brief")>
    <Description("Passwort für den angegebenen E-Brief-Provider-Account")>
    <PasswordPropertyText(True)>
    Public Property EBriefProviderPassword As String
        Get
            ' A value starting with the marker is encrypted: the marker's length is cut off and
            ' the rest is decrypted. A value without the marker is returned as it is stored.
            If _EBriefProviderPassword.Value.StartsWith(cstrEncryptedPwdMarker) Then
                Return clCryptoAPI.DecryptSavedPasswordAes(_EBriefProviderPassword.Value.Substring(cstrEncryptedPwdMarker.Length))
            Else
                Return _EBriefProviderPassword.Value
            End If
        End Get
        Set(value As String)
            ' Every assignment is encrypted and prefixed with the marker. For example, setting
            ' "abc" stores the marker followed by the ciphertext, and the getter then takes the
            ' decrypt path and returns "abc".
            _EBriefProviderPassword.Value = cstrEncryptedPwdMarker & clCryptoAPI.EncryptSavedPasswordAes(value)
        End Set
    End Property
    ''' <summary>
    ''' Friend-only access to the raw stored text, including the marker, without decryption.
    ''' </summary>
    Friend ReadOnly Property EBriefProviderPasswordEncrypted As String
        Get
            Return _EBriefProviderPassword.Value
        End Get
    End Property


    ''' <summary>
    ''' Zusätzliche Einstellungen für den eBrief-Provider
    ''' </summary>
    <Category("E-Brief")>
    <Description("Zusätzliche Einstellungen für den eBrief-Provider")>
    Public Property EBriefProviderAdditionalSettings As New clDBPropertyString("EBriefProviderAdditionalSettings", "") 'Key=Value;Key=Value;

    ''' <summary>
    ''' Maximale Anzahl von parallelen Threads für die Verarbeitung der Briefe.
    ''' </summary>
    <Category("E-Brief")>
    <Description("Maximale Anzahl von parallelen Threads für die Verarbeitung der Briefe.")>
    Public Property EBriefMaxUploadThreads As New clDBPropertyInt("EBriefMaxUploadThreads", 3)

    ''' <summary>
    ''' Defaults to empty; according to the description, completion e-mails go to the addresses
    ''' entered here.
    ''' </summary>
    <Category("E-Brief")>
    <Description("Wenn ein Teilauftrag abgeschlossen ist, eine E-Mail an die angegebene Adrese senden")>
    Public Property EBriefNotificationEMailAddresses As New clDBPropertyString("EBriefNotificationEMailAddresses", "")
#End Region

#Region "OutputPro-Properties"
    ''' <summary>
    ''' Anzahl der Worker-Prozesse, die für die PDF-Generierung gestartet werden.
    ''' </summary>
    <Category("OutputPro v2")>
    <Description("Anzahl der Worker-Prozesse, die für die PDF-Generierung gestartet werden.")>
    Public Property OutputProWorkerCount As New clDBPropertyInt("OutputProWorkerCount", 6)

    ''' <summary>
    ''' Format-Definitionen für OutputPro v2 Variablen
    ''' </summary>
    <Category("OutputPro v2")>
    <Description("Format-Definitionen für OutputPro v2 Variablen")>
    <Editor("eAgentur." & NameOf(OutputProVariableFormatDefinitionsEditor), GetType(Drawing.Design.UITypeEditor))>
    <clDBProperties.ConfigmanagementSetting>
    Public Property OutputProVariableFormatDefinitions As New clDBPropertyString("OutputProVariableFormatDefinitions", "")

#End Region

#Region "Zahlungen Properties"
    ''' <summary>
    ''' Caps the records per direct-debit DTA file at 999 by default; the description says the right
    ''' limit depends on the bank.
    ''' </summary>
    <Category("Export")>
    <Description("Maximale Anzahl der Datensätze die eine Lastschrift-DTA-Datei enthalten darf. Diese Anzahl ist von Ihrer Bank abhängig.")>
    Public Property DTAMaxRecords As New clDBPropertyInt("DTAMaxRecords", 999)

    ''' <summary>
    ''' Gibt an, ob eine SEPA Lastschrift/Überweisung als Einzel- (False) oder Sammelbuchungen (True) gebucht werden sollen.
    ''' </summary>
    <Category("Export")>
    <Description("Gibt an, ob eine SEPA Lastschrift/Überweisung als Einzel- (False) oder Sammelbuchungen (True) gebucht werden sollen.")>
    Public Property SEPABatchBooking As New clDBPropertyBoolean("SEPABatchBooking", True)

    ''' <summary>
    ''' Gibt an, ob eine SEPA Lastschrift/Überweisung die Kundenadressen enthält.
    ''' </summary>
    <Category("Export")>
    <Description("Gibt an, ob eine SEPA Lastschrift/Überweisung die Kundenadressen enthält.")>
    Public Property SEPAWithAddress As New clDBPropertyBoolean("SEPAWithAddress", False)

    ''' <summary>
    ''' Vorlage für den Dateinamen für SEPA Dateien . (xText-Ausdruck) (Abfrage des aktuellen Timestamps mit [NOW], Abfrage der Transaktionsnummer mit [TRANSID], Es sind nur Produktfelder erlaubt)
    ''' </summary>
    <Category("Export")>
    <Description("Vorlage für den Dateinamen für SEPA Dateien. (xText-Ausdruck) (Abfrage des aktuellen Timestamps mit [NOW], Abfrage der Transaktionsnummer mit [TRANSID], Es sind nur Produktfelder erlaubt)")>
    Public Property SEPAFileNameTemplate As New clDBPropertyString("SEPAFileNameTemplate", "")

    ''' <summary>
    ''' The SEPA format enum is stored as text, using the same pattern as DistributionLockAction,
    ''' and carries the ConfigmanagementSetting marker attribute.
    ''' </summary>
    <Category("Export")>
    <clDBProperties.ConfigmanagementSetting>
    <Description("Statt nur Systemlog-Eintrag eine Exception werfen wenn die hochzuladende Datei lokal nicht existiert")>
    <TypeConverter(GetType(clSepaFormatTypeConverter))>
    Public Property SEPAPaymentFormatVersion As garveLin.Net.BankTools.clPaymentSEPA.enSepaFormat
        Get
            ' The stored name is turned back into an enum member by
            ' clSepaFormatTypeConverter.Instance, so the text must be a name this converter
            ' recognises.
            Return clSepaFormatTypeConverter.Instance.ValueFromString(_SEPAPaymentFormatVersion.StringValue)
        End Get
        Set(value As garveLin.Net.BankTools.clPaymentSEPA.enSepaFormat)
            ' Stores the enum member's name as text.
            _SEPAPaymentFormatVersion.Value = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' An xText expression in which each pipe starts a new line, so the default produces two lines
    ''' of booking text.
    ''' </summary>
    <Category("Export")>
    <Description("Vorlage für den Buchungstext bei Sollstellungen. (xText-Ausdruck, Pipe=Zeilenumbruch)")>
    Public Property DTATemplateDebit As New clDBPropertyString("DTATemplateDebit", "[19805] Vertr. [20000]|[65008]") '10.06.2015: Lastschriftsammler DTA wird um Buchungen zu Gutschriften erweitert

    ''' <summary>
    ''' The default has two pipes and therefore produces three lines of booking text.
    ''' </summary>
    <Category("Export")>
    <Description("Vorlage für den Buchungstext bei Auszahlungen für Kunden. (xText-Ausdruck, Pipe=Zeilenumbruch)")>
    Public Property DTATemplateCredit As New clDBPropertyString("DTATemplateCredit", "[19805] [60003]|Vertr. [20000]|Fonds: [20999]")

    ''' <summary>
    ''' The default contains no pipe, so the fee booking text is a single line.
    ''' </summary>
    <Category("Export")>
    <Description("Vorlage für den Buchungstext bei Auszahlungen von Gebührenabrechnungen. (xText-Ausdruck, Pipe=Zeilenumbruch)")>
    Public Property DTATemplateCreditFondsCosts As New clDBPropertyString("DTATemplateCreditFondsCosts", "Beleg [60808] [60003] für Fonds: [60999]")


    ''' <summary>
    ''' Uses the same placeholder rules as SEPAFileNameTemplate; the default is empty.
    ''' </summary>
    <Category("Export")>
    <Description("Vorlage für den Dateinamen für DTAZV Dateien. (xText-Ausdruck) (Abfrage des aktuellen Timestamps mit [NOW], Abfrage der Transaktionsnummer mit [TRANSID], Es sind nur Produktfelder erlaubt)")>
    Public Property DTAZVFileNameTemplate As New clDBPropertyString("DTAZVFileNameTemplate", "")

    ''' <summary>
    ''' The description lists the values 0 to 2, and the default 0 means shared fees. Nothing here
    ''' checks that the value stays in that range.
    ''' </summary>
    <Category("Export")>
    <Description("Konstenverrechnungsschlüssel der DTAZV-Dateien (0 = Geteilte Gebühren, 1 = alle Gebühren Auftraggeber, 2 = alle Gebühren Begünstigter")>
    Public Property DTAZVCostCalculationType As New clDBPropertyInt("DTAZVCostCalculationType", 0)

    ''' <summary>
    ''' A list of two-letter country codes separated by ',', ';' or spaces. The empty default lists
    ''' no country.
    ''' </summary>
    <Category("Export")>
    <Description("Zweistellige Länderkürzel, bei denen Kontonummer und BLZ mit führender 0 exportiert werden. (Trenner sind ',', ';' und Leerzeichen)")>
    Public Property DTAZVLeadingZeroCountries As New clDBPropertyString("DTAZVLeadingZeroCountries", "") 'csv

    ''' <summary>
    ''' Gibt an, ob mehrfache Zahlungsaufträge an identische Konten auf Nachfrage zusammengefasst werden können.
    ''' </summary>
    <Category("Export")>
    <Description("Gibt an, ob mehrfache Zahlungsaufträge an identische Konten auf Nachfrage zusammengefasst werden können.")>
    Public Property AggregatePayments As New clDBPropertyBoolean("AggregatePayments", True)


    ''' <summary>
    ''' Gibt an, ob mehrfache Zahlungsaufträge an identische Konten auf Nachfrage zusammengefasst werden können. Hierbei wird noch zusätzlich auf die Vertragsnummer gruppiert. Die Einstellung AggregatePayments muss dafür true sein.
    ''' </summary>
    <Category("Export")>
    <Description("Gibt an, ob mehrfache Zahlungsaufträge an identische Konten auf Nachfrage zusammengefasst werden können. Hierbei wird noch zusätzlich auf die Vertragsnummer gruppiert. Die Einstellung AggregatePayments muss dafür true sein.")>
    Public Property AggregatePaymentsPerContract As New clDBPropertyBoolean("AggregatePaymentsPerContract", False)

    ''' <summary>
    ''' Gibt an, ob alle von der Bank abgeholten Kontoauszüge automatisch auch als Datei in einen Ordner exportiert werden.
    ''' </summary>
    <Category("Export")>
    <Description("Gibt an, ob alle von der Bank abgeholten Kontoauszüge automatisch auch als Datei in einen Ordner exportiert werden. (%PaymentPath%\Kontoauszuege)")>
    Public Property ExportBankStatementsOnArrival As New clDBPropertyBoolean("ExportBankStatementsOnArrival", False)

    ''' <summary>
    ''' Trennzeichen für die Erzeugung von CSV-Dateien.
    ''' </summary>
    <Category("Export")>
    <Description("Trennzeichen für die Erzeugung von CSV-Dateien.")>
    Public Property CSvOutputDelimiter As New clDBPropertyString("CSvOutputDelimiter", ";")

    ''' <summary>
    ''' The comma decimal point pairs with the default semicolon delimiter, so a value such as 1,5
    ''' is not split into two fields.
    ''' </summary>
    <Category("Export")>
    <Description("Zeichen für den Dezimalpunkt bei der Ausgabe von CSV-Dateien")>
    Public Property CSvOutputDecimalPoint As New clDBPropertyString("CSvOutputDecimalPoint", ",")

    ''' <summary>
    ''' The VB literal """" is a single double-quote character, so text fields are wrapped in " by
    ''' default.
    ''' </summary>
    <Category("Export")>
    <Description("Zeichen für die Kennzeichnung von Text-Feldern bei der Ausgabe von CSV-Dateien")>
    Public Property CSvOutputQuote As New clDBPropertyString("CSvOutputQuote", """")

    ''' <summary>
    ''' A pass-through string property whose allowed values come from
    ''' clDataExportFormatTypeConverter.
    ''' </summary>
    <Category("Export")>
    <Description("Standard Daten-Export Format")>
    <TypeConverter(GetType(clDataExportFormatTypeConverter))>
    Public Property DefaultDataTableExportFormat As String
        Get
            Return _DefaultDataTableExportFormat.Value
        End Get
        Set(value As String)
            _DefaultDataTableExportFormat.Value = value
        End Set
    End Property

    ''' <summary>
    ''' The line ending is stored as a name offered by clCSVLineEndingsTypeConverter.
    ''' </summary>
    <Category("Export")>
    <Description("Standard Daten-Export Format")>
    <TypeConverter(GetType(clCSVLineEndingsTypeConverter))>
    Public Property CSVLineEndings As String
        Get
            ' An empty or Nothing stored value reads back as "CRLF", so callers never receive an
            ' empty line-ending name.
            If String.IsNullOrEmpty(_CSVLineEndings.Value) Then
                Return "CRLF"
            Else
                Return _CSVLineEndings.Value
            End If
        End Get
        Set
            ' The value is stored exactly as given, so assigning an empty string makes the getter
            ' report "CRLF" again.
            _CSVLineEndings.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "VERTRAULICH/STRENG VERTRAULICH"; per the description, this text additionally
    ''' marks confidential data when it is exported.
    ''' </summary>
    <Category("Export")>
    <Description("Zusätzliche Kennzeichnung von vertraulichen Daten, wenn diese exportiert werden")>
    Public Property SensitiveInformationMarker As New clDBPropertyString("SensitiveInformationMarker", "VERTRAULICH/STRENG VERTRAULICH")
#End Region

#Region "Import-Properties"
    ''' <summary>
    ''' Per the description, enabling this also enables the company mode. It is independent of the
    ''' ...Only flag below, which the description says does not enable that mode.
    ''' </summary>
    <Category("Import")>
    <Description("Ermöglicht den Import und das Verbuchen von Kontoumsätzen ohne Angabe eines spezifischen Produkts. AKTIVIERT den GESELLSCHAFTSMODUS.")>
    Public Property ImportAssignForMultipleProductsAtOnce As New clDBPropertyBoolean("ImportAssignForMultipleProductsAtOnce", False) 'Importe: AllProductAssignment & Vermittler: =>Alle Produkte standardmäßig auswählbar
    <Category("Import")>
    <Description("Ermöglicht den Import und das Verbuchen von Kontoumsätzen ohne Angabe eines spezifischen Produkts. Dies ist nicht der Gesellschaftsmodus.")>
    Public Property ImportAssignForMultipleProductsAtOnceOnly As New clDBPropertyBoolean("ImportAssignForMultipleProductsAtOnceOnly", False) 'Importe: AllProductAssignment & Vermittler: wenn der Vermittler nur so ausgestellt die Erlaubns besitzt
    ''' <summary>
    ''' A comma-separated list of field numbers, in the same numeric form as the xText templates,
    ''' that defines the columns of the assignment dialog.
    ''' </summary>
    <Category("Import")>
    <Description("Definition der Feldliste für den ""Kontodaten zuweisen"" Dialog.")>
    Public Property ImportAssignFieldList As New clDBPropertyString("ImportAssignFieldList", "20000,20930,20650,20003") 'Importe: AllProductAssignment & Vermittler: Adress- und Translationsfelder
    ''' <summary>
    ''' The character class is negated, so every character outside the listed uppercase letters,
    ''' umlauts, ß and digits matches and is deleted. Lowercase letters match as well. For example,
    ''' "ÜBERW. 12/3" becomes "ÜBERW123".
    ''' </summary>
    <Category("Import")>
    <Description("Löschmuster (Regex) für die Suche von zusammengehörigen Importbuchungen anhand eines vereinfachten Kontotexts. (Im Normalfall werden alle Sonderzeichen gesucht und gelöscht.)")>
    Public Property ImportAssignRegexPattern As New clDBPropertyString("ImportAssignRegexPattern", "[^ABCDEFGHIKLMNOPQRSTUVWXYZÜÄÖß0123456789]") 'Importe: AllProductAssignment & Vermittler: Regex zu meiner Vermittler Dateinamensüberprüfung. Leeren Regex übergeben, um Namenskonvention außer Kraft zu setzen.
    ''' <summary>
    ''' Both valuta flags default to False and are separate booleans, so importing as value date and
    ''' importing as document date can be enabled together or one at a time.
    ''' </summary>
    <Category("Import")>
    <Description("Wertstellungsdatum als Valutadatum importieren.")>
    Public Property ImportValutaAsValuta As New clDBPropertyBoolean("ImportValutaAsValuta", False) 'Valuta sollte als erstes importiert und sofort zugewiesen werden.
    <Category("Import")>
    <Description("Wertstellungsdatum als Belegdatum importieren.")>
    Public Property ImportValutaAsDocument As New clDBPropertyBoolean("ImportValutaAsDocument", False) 'Valuta Import wird dann so verwendet, dass nur ein Dokument angelegt wird und ansonsten kein Import laufen soll 

#End Region


End Class
