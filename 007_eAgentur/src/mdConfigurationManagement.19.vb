' Defines two enumerations for configuration management: one chooses which area of the
' configuration an operation covers, and the other classifies problems found when configuration
' data is checked. Every member carries a DescriptionAttribute from System.ComponentModel, which
' is why that namespace is imported. The attribute holds a German label that can be read at
' runtime by reflection for display, while code compares the numeric member values.
Imports System.ComponentModel

Partial Public Module mdConfigurationManagement

    ''' <summary>
    ''' Values are explicit, so a value stored or passed as an integer maps to the same member even
    ''' if members are reordered. 0 is the whole configuration and 1 to 8 each name one area.
    ''' </summary>
    Public Enum enConfigType
        ''' <summary>
        ''' The value -1 keeps "no configuration" apart from 0. An enConfigType variable that is
        ''' never assigned defaults to 0, which is enWholeConfig, not enNone.
        ''' </summary>
        <Description("Keine Konfiguration")> enNone = -1
        <Description("Gesamte Konfiguration")> enWholeConfig = 0
        <Description("System-Konfiguration")> enSystemConfig = 1
        <Description("Produkt-Konfiguration")> enProductConfig = 2
        <Description("Buchhaltungs-Konfiguration")> enAccountingConfig = 3
        <Description("dalmeRia-Konfiguration")> enAifConfig = 4
        <Description("Datenbank-Konfiguration")> enDataBaseConfig = 5
        <Description("Einstellungs-Konfiguration")> enSettingsConfig = 6
        <Description("CMS-Konfiguration")> enCMSConfig = 7
        <Description("Übersetzungs-Konfiguration")> eni18nConfig = 8
    End Enum

    ''' <summary>
    ''' Codes are grouped into numeric blocks by area: reports from 1, scripts at 31 and 50,
    ''' processes from 61, CMS files from 91, records from 111, translation at 141, lookup lists
    ''' from 171, select options at 251, forms at 261 and config-git at 291. The gaps allow new
    ''' codes to be added to a block without changing existing numbers.
    ''' </summary>
    Public Enum enConfigError
        ''' <summary>
        ''' No member is 0, so an unassigned enConfigError variable matches no named member. Unknown
        ''' at -1 is the explicit catch-all.
        ''' </summary>
        <Description("Unbekannter Fehler")> Unknown = -1
        ''' <summary>
        ''' In each description, the text before the colon names the area the error belongs to.
        ''' </summary>
        <Description("Bericht: Leere Berichtsgruppe")> EmptyReportGroup = 1
        <Description("Berichtsgruppe: Leere Hauptgruppe")> EmptyMainReportGroup = 2
        <Description("Bericht: Fehlende Berichtsgruppe")> MissingReportGroup = 3
        <Description("Berichtsgruppe: Fehlende Hauptgruppe")> MissingMainReportGroup = 4
        <Description("Abfragengruppe: Fehlende Hauptgruppe")> MissingMainQueryGroup = 5
        <Description("Bericht: Mehrfachverwendung eines Namens")> ReportNameMultipleUse = 6
        <Description("Bericht: Fehlendes Briefpapier")> MissingStationaryReport = 7
        <Description("Bericht: Fehlender Header")> MissingHeaderReport = 8
        <Description("Bericht: Fehlender Footer")> MissingFooterReport = 9
        <Description("Bericht: Fehlender eingebetteter Bericht")> MissingIncludedReport = 10
        <Description("Bericht: Fehlender E-Mail-Anschreiben-Bericht")> MissingArchivEmaiCoverReport = 11
        <Description("Bericht: Fehlender Anhang Bericht")> MissingAttachmentReport = 12
        <Description("Bericht: Fehlender Anhangs-Datei-Datensatz")> MissingAttachmentFileRecord = 13
        <Description("Bericht: Fehlende Anhangs-Datei")> MissingAttachmentFile = 14
        <Description("Bericht: Fehlender Bericht für die Einstellung MissingDMSRemindDocumentReportName")> MissingDMSRemindDocumentReport = 15
        <Description("Bericht: Fehlender Bericht für die Einstellung MissingDMSRequestDocumentReportName")> MissingDMSRequestDocumentReport = 16
        <Description("Bericht: Fehlender Bericht für die Einstellung DesiredShippingTypeEMailReport ")> MissingDesiredShippingTypeEMailReport = 17
        <Description("Bericht: Fehlender mimevelOnline Bericht")> MissingMimevelOnlineReport = 18
        <Description("Bericht: Fehlender mimevelOnline Custom-Bericht")> MissingMimevelOnlineCustomReport = 19
        <Description("Fehlender Belegtyp eines Berichts")> MissingReceiptTypeForReport = 20
        <Description("Bericht: Abfrage mit direkt refenzierten Web-CustomFeldern")> HardCodedCustomFieldColumnsinWebQuery = 21
        <Description("Bericht: Fehlender eingebetteter Active-Reports Bericht")> MissingIncludedActiveReport = 22
        ''' <summary>
        ''' Codes 23 to 25 cover faulty queries and filter parameters rather than missing
        ''' references.
        ''' </summary>
        <Description("Bericht: Fehlerhafte ixbeRen Abfrage")> WrongReportQuery = 23
        <Description("Bericht: Fehlerhafte Web Abfrage")> WrongMiddlewareQuery = 24
        <Description("Bericht: Fehlerhafte Filter-Parameter")> WrongFilterParameters = 25

        ''' <summary>
        ''' Both script codes form one group even though their numbers are not adjacent.
        ''' </summary>
        <Description("Skripte: Falsches .NET Script")> NetScriptCompileError = 31
        <Description("Skripte: Falsches Java Script")> JavaScriptCompileError = 50

        ''' <summary>
        ''' Codes 61 to 70 concern process states, transitions and the forms, scripts and reports
        ''' they reference.
        ''' </summary>
        <Description("Prozess: Fehlender Prozess für Zustand")> MissingProcessForState = 61
        <Description("Prozess: Fehlender Ausgangszustand für Prozessübergang")> MissingProcessSourceState = 62
        <Description("Prozess: Fehlender Zielzustand für Prozessübergang")> MissingProcessTargetState = 63
        <Description("Prozess: Fehlende Oberfläche")> MissingFormForProcessState = 64
        <Description("Prozess: Fehlendes .NET Script")> MissingScriptForProcessState = 65
        <Description("Prozess: Fehlendes mimevelOnline Script")> MissingWebScriptForProcessState = 66
        <Description("Prozess: Fehlender Bericht")> MissingReportForProcessState = 67
        <Description("Prozess: Fehlende XForm")> MissingProcessForXForm = 68
        <Description("Prozess: Mehrfachverwendung eines Prozessnamens")> ProcessNameMultipleUse = 69
        <Description("Prozess: Fehlender Prozess bei Prozessstart über einen Prozessübergang")> MissingProcessForStartExternalProcess = 70

        ''' <summary>
        ''' Codes 91 to 95 concern CMS files: missing paths, failed downloads, absent files, shared
        ''' sequences and XML content.
        ''' </summary>
        <Description("CMS: Fehlender Dateipfad bei einer CMS Datei")> MissingFilePathForCMSFile = 91
        <Description("CMS: Downloadfehler bei CMS Datei")> DownloadErrorCMSFile = 92
        <Description("CMS: Nicht existierende CMS Datei")> NonExistingCMSFile = 93
        <Description("CMS: Mehrfachverwendung einer FileSequence bei CMS Daten")> FileSequenceInMultipleCMSData = 94
        <Description("CMS: XML Datei als CMS Datei hinterlegt")> XMLFileASCMSFile = 95

        ''' <summary>
        ''' Codes 111 to 114 are record-level checks on key encoding, key characters and letter
        ''' case.
        ''' </summary>
        <Description("Datensatz: ID mit falscher XML Codierung")> WrongXMLEncodedKey = 111
        <Description("Datensatz: ID mit unerlaubten Zeichen")> KeyWithUnallowedChars = 112
        <Description("Datensatz: Falsche Großkleinschreibung des Owners")> WrongCaseInOwner = 113
        <Description("Datensatz: Unterschiedliche Großkleinschreibung im ConfigPath")> WrongCaseInConfigPath = 114

        <Description("Übersetzung: Fehlende Übersetzung")> MissingTranslation = 141

        ''' <summary>
        ''' Codes 171 to 174 cover lookup lists that are missing, empty, fully hidden or hold
        ''' duplicate keys.
        ''' </summary>
        <Description("Nachschlagsliste: Fehlende Lookupliste")> MissingLookupList = 171
        <Description("Nachschlagsliste: Lookupliste ohne Optionen")> EmptyLookupList = 172
        <Description("Nachschlagsliste: Nur versteckte Elemente")> LookupListOnlyHiddenElements = 173
        <Description("Nachschlagsliste: Doppelte Schlüssel")> LookupListDuplicateKeys = 174

        <Description("SelectOption: Undefinierte Select Option")> UndefinedSelectOption = 251

        <Description("Oberfläche: Eingebettete XForm fehlt")> MissingIncludedXForm = 261

        ''' <summary>
        ''' This is the only code in its block.
        ''' </summary>
        <Description("Config-Git: Doppelter Autocounter Key")> ConfigGitDuplicateAutoCounterFile = 291
    End Enum

End Module
