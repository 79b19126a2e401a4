' Holds the database-wide settings of the application as properties of a partial class, each
' backed by a clDBPropertyInt, clDBPropertyString or clDBPropertyBoolean object that is created
' with its setting key and default value. Category and Description from System.ComponentModel
' group and label the properties for a property grid, and Editor and TypeConverter attributes
' supply the editing UI for some of them. Several properties are wrappers over backing objects
' kept outside this file: they turn a stored string into a string array, an enum or a display text
' and back. The shared flag IsNewDb is the one value here that reads settings directly, and it
' does so once, when the type is initialised.
Option Explicit On
Option Strict On

Imports eAgentur.Diagnostics
Imports eAgentur.Versionierung

Imports System.ComponentModel

Imports System.Environment
Imports System.Xml.Serialization

Partial Public Class clDBProperties
#Region "Properties"
    ''' <summary>
    ''' Evaluated once, the first time the class's shared members are used, so it does not change
    ''' for the rest of the process even after version settings are written. It is True only when
    ''' both global settings, "PatchVersionDB" and the one named by VersionSettingName, are null or
    ''' empty. AndAlso skips the second lookup when the first setting has a value.
    ''' </summary>
    Friend Shared ReadOnly IsNewDb As Boolean = String.IsNullOrEmpty(Settings.LoadDBSetting("PatchVersionDB", Nothing, True, clSettings.enSettingType.enGlobalSetting)) AndAlso String.IsNullOrEmpty(Settings.LoadDBSetting(VersionSettingName, Nothing, True, clSettings.enSettingType.enGlobalSetting))

    ''' <summary>
    ''' Both counter defaults have nine digits, as the description asks: planning accounts start at
    ''' 800,000,000 and nav accounts at 700,000,000, so the two defaults are 100,000,000 apart.
    ''' </summary>
    <Category("dalmeRia")>
    <Description("Startwert für Planungskonten, sollte 9-stellig sein.")>
    Public Property CounterStartPlanType As New clDBPropertyInt("CounterStartPlanType", 800000000)

    <Category("dalmeRia")>
    <Description("Startwert für Navkonten, sollte 9-stellig sein.")>
    Public Property CounterStartNavType As New clDBPropertyInt("CounterStartNavType", 700000000)

    ''' <summary>
    ''' The default is a comma-separated list of eight field codes in one string; the value is kept
    ''' as text, not split here.
    ''' </summary>
    <Category("dalmeRia")>
    <Description("Auflistung von anzuzeigenden Feldern im Strukturbaum des Beteiligungsmanagements")>
    <ConfigmanagementSetting>
    Public Property MandatorStructureDisplayFields As New clDBPropertyString("MandatorStructureDisplayFields", "H0817,H0801,H1806,H1802,H1805,H1808,B0808,H1801")

    ''' <summary>
    ''' The default of 3660 days is about ten years (3660 / 366 = 10).
    ''' </summary>
    <Category("Allgemein")>
    <Description("Anzahl von Tagen nach denen Dokumente im eService Archiv auf dem Webserver gelöscht werden")>
    Public Property ArchiveDeleteDocumentAfterDays As New clDBPropertyInt("ArchiveDeleteDocumentAfterDays", 3660)

    ''' <summary>
    ''' The default suffix is an empty string. This property and RDPRedirectToClientTypes are the
    ''' two in this class that carry WebSynchronize(False).
    ''' </summary>
    <Category("Allgemein")>
    <Description("Gibt den Suffix für die Codeübertragung an. Interessant bei mehreren Datenbanken mit gleichem Owner aber unterschiedlichen Modulen. \Owner.Suffix\...")>
    <WebSynchronize(False)>
    Public Property CodeManagerSuffix As New clDBPropertyString("CodeManagerSuffix", "")

    <Category("Allgemein")>
    <Description("Manche Aktionen können bei einer Verbindung zu einem Terminalserver (RDP) auf dem lokalen Rechner ausgeführt werden, z.B. E-Mail in Outlook öffnen")>
    Public Property OpenOnRDPClient As New clDBPropertyBoolean("OpenOnRDPClient", False)

    ''' <summary>
    ''' Stored as one comma-separated string; the default lists two entries, "Outlook" and "Dial".
    ''' </summary>
    <Category("Allgemein")>
    <Description("Welche Operationen sollen bei einer Terminalserversitzung am Client ausgeführt werden? Mögliche Werte: Outlook, Dial, http und alle Dateiendungen wie xls doc")>
    <WebSynchronize(False)>
    Public Property RDPRedirectToClientTypes As New clDBPropertyString("RDPRedirectToClientTypes", "Outlook,Dial")

    ''' <summary>
    ''' Passes a third constructor argument of True. UseNewBankAccounts, UseNewCalculation,
    ''' UseNewFondsCosts, UseNewProvBookingSystem, UseCentralEvents, SollTransSimpleMode and
    ''' ShowForeignCurrencyFields pass it too.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Adressen werden in separater Tabelle (B0) gespeichert")>
    <ConfigmanagementSetting>
    Public Property UseNewAddresses As New clDBPropertyBoolean("UseNewAddresses", False, True)

    <Category("Allgemein")>
    <Description("Bankverbindungen werden in separater Tabelle (B2) gespeichert")>
    <ConfigmanagementSetting>
    Public Property UseNewBankAccounts As New clDBPropertyBoolean("UseNewBankAccounts", False, True)

    ''' <summary>
    ''' Defaults to True and is built with two arguments only, unlike the neighbouring UseNew flags
    ''' that pass a third True.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Gibt an, ob schon auf Zweckbankverbindungen umgestellt wurde.")>
    <ConfigmanagementSetting>
    Public Property UseNewBankAccountUsage As New clDBPropertyBoolean("UseNewBankAccountUsage", True)

    <Category("Allgemein")>
    <Description("Gibt die Standardwährung für Bankverbindungen an.")>
    <ConfigmanagementSetting>
    Public Property BankAccountDefaultCurrency As New clDBPropertyString("BankAccountDefaultCurrency", "EUR")

    <Category("Allgemein")>
    <Description("Gibt an, ob die Berechnungen schon auf BR/BL umgestellt wurden.")>
    <ConfigmanagementSetting>
    Public Property UseNewCalculation As New clDBPropertyBoolean("UseNewCalculation", False, True)

    <Category("Allgemein")>
    <Description("Gibt an, ob die Zahlungen aus der Gebührenabrechnung mit dem neuen Modus ausgeführt wird.")>
    <ConfigmanagementSetting>
    Public Property UseNewFondsCosts As New clDBPropertyBoolean("UseNewFondsCosts", True, True)

    <Category("Allgemein")>
    <Description("Gibt an, ob die Provisionsbuchungen jetzt auch in der BD Tabelle landen.")>
    <ConfigmanagementSetting>
    Public Property UseNewProvBookingSystem As New clDBPropertyBoolean("UseNewProvBookingSystem", False, True)

    <Category("Allgemein")>
    <Description("Nutzung der Software")>
    Public Property CustomerType As New clDBPropertyString("CustomerType", "Fondsverwaltung")


    <Category("Allgemein")>
    <Description("Name eines T62 Scripts. Script wird für die Verarbeitung der Fremderfassungsdaten benutzt. Typ=Importscript")>
    Public Property DataAcquisitionScript As New clDBPropertyString("DataAcquisitionScript", "")

    <Category("Allgemein")>
    <Description("Schaltet die interne Cache-Funktion ab.")>
    Public Property NoDataCaching As New clDBPropertyBoolean("NoDataCaching", False)

    ''' <summary>
    ''' Exposes one stored string as an array of lines so that StringArrayEditor can edit it in the
    ''' property grid, one table per line. The text is held in mstrDeDuplicateFilterFields, which is
    ''' declared outside this file.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Feldlisten die für die Duplikatssuche verwendet werden. Jede Zeile enthält eine Tabelle. Für die unscharfe Suche muss zusätzlich das Feld FL_Parameters mit den nötigen Suchoptionen (SearchMode/SearchWeight) gefüllt werden.")>
    <Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(Drawing.Design.UITypeEditor))>
    Public Property DeDuplicateFilterFields() As String()
        Get
            ' Splits on the two-character CRLF sequence and drops empty entries. For example, "A"
            ' CRLF "B" CRLF CRLF "C" yields {"A", "B", "C"}. A lone LF is not a separator, so such
            ' text stays in a single element.
            Return mstrDeDuplicateFilterFields.Value.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            ' Joins the lines with CRLF, so a read after a write returns the same array minus any
            ' empty lines. Assigning Nothing makes String.Join throw ArgumentNullException.
            mstrDeDuplicateFilterFields.Value = String.Join(vbCrLf, value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same CRLF split and join as DeDuplicateFilterFields, with
    ''' mstrIgnoreFieldsForCloning as the backing store.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Feldlisten die bei einer Duplizierung außer Acht gelassen werden. Jede Zeile enthält eine Tabelle.")>
    <ConfigmanagementSetting>
    <Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=1.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(Drawing.Design.UITypeEditor))>
    Public Property IgnoreFieldsForCloning() As String()
        Get
            Return mstrIgnoreFieldsForCloning.Value.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            mstrIgnoreFieldsForCloning.Value = String.Join(vbCrLf, value)
        End Set
    End Property

    <Category("Allgemein")>
    <Description("Maximale Anzahl angezeigte Ergebnisse bei Duplikatssuche")>
    Public Property DeDuplicateMaxRecords As New clDBPropertyInt("DeDuplicateMaxRecords", 100)

    <Category("Allgemein")>
    <Description("Wenn aktiv, kann z.B. ein zweiter Kunde mit der gleichen Meldeadresse angelegt werden. Standard=Nein")>
    <ConfigmanagementSetting>
    Public Property AllowAddNewRecordWithExistingPerson As New clDBPropertyBoolean("AllowAddNewRecordWithExistingPerson", False)

    <Category("Allgemein")>
    <Description("Gibt an, ob alle Empfänger einer Kampagnen beim Öffnen der Kampagne automatisch aktiviert sind")>
    <ConfigmanagementSetting>
    Public Property CampaignInitialRecipientChecked As New clDBPropertyBoolean("CampaignInitialRecipientChecked", True)

    ''' <summary>
    ''' The default is one comma-separated string of field codes, read as a single value here.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Feldliste für zu anonymisierende Adressfelder")>
    <ConfigmanagementSetting>
    Public Property FieldsToAnonymise As New clDBPropertyString("FieldsToAnonymise", "B0870,B0871,B0804,B0805,B0806,B0807,B0808,B0809,B0810,B0812,B0813,B0815,B0816,B0817,B0818,B0819,B0820,B0821,B0822,B0823,B0824,B0825,B0826,B0831,B0832,B0834,B0854,B0890,B3800,B3801,B3802,B3803,B3804,B3805,B2800,B2801,B2802,B2803,B2804,B2805,B4804,6G801,6G803,6G804,6G805,6G806,6G807,50890,Q6002,Q6004,Q6005,Q6008,Q6011,Q6013,Q6014")

    <Category("Allgemein")>
    <Description("Gibt an, ob der alte oder der neue Abfragedesigner verwendet werden soll.")>
    <ConfigmanagementSetting>
    Public Property UseNewQueryDesigner As New clDBPropertyBoolean("UseNewQueryDesigner", True)

    <Category("Allgemein")>
    <Description("Gibt an, wie viele Elemente in die Vergleichs-Auswahl geladen werden sollen. -1 legt kein Limit fest.")>
    <ConfigmanagementSetting>
    Public Property QueryDesignerCompareItemsMaxRecord As New clDBPropertyInt("QueryDesignerCompareItemsMaxRecord", -1)

    <Category("Allgemein")>
    <Description("Ereignisse, Eigenschaften und Dateien werden in zentralen Tabellen (7K,7M,7Q) gespeichert")>
    <ConfigmanagementSetting>
    Public Property UseCentralEvents As New clDBPropertyBoolean("UseCentralEvents", False, True)

    ''' <summary>
    ''' The ENVIRONMENT process variable takes precedence over the stored value, so a variable set
    ''' on the machine overrides what is saved in the database.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Gibt an, ob das System als PRODUCTION, STAGING oder DEV System genutzt wird")>
    <TypeConverter(GetType(clEnvironmentTypeConverter))>
    Public Property Environment As mdPublicEnums.enEnvironmentType
        Get
            ' Qualified with System because the class's own Environment property would otherwise
            ' hide the imported System.Environment members inside this getter. The variable text
            ' is upper-cased before it is compared.
            Dim envVar = MakeText(System.Environment.GetEnvironmentVariable("ENVIRONMENT")).ToUpper
            ' When ENVIRONMENT is set to "staging", the string "STAGING" is parsed by
            ' clEnvironmentTypeConverter. When the variable is empty, the text stored in
            ' _Environment is parsed instead.
            Return clEnvironmentTypeConverter.Instance.ValueFromString(If(envVar.IsNotEmpty, envVar, _Environment.StringValue))
        End Get
        Set(value As mdPublicEnums.enEnvironmentType)
            ' Stores the enum member name as text. While ENVIRONMENT is set, the getter still
            ' returns the variable's value, so a write does not show up on the next read.
            _Environment.Value = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Uses the same line-per-entry storage as DeDuplicateFilterFields, backed by
    ''' _FieldsForTranslation. Empty lines are dropped on read.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Feldliste für die Übersetzungskeys autogeneriert werden können")>
    <ConfigmanagementSetting>
    <Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(Drawing.Design.UITypeEditor))>
    Public Property FieldsForTranslation() As String()
        Get
            Return _FieldsForTranslation.Value.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            _FieldsForTranslation.Value = String.Join(vbCrLf, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so no event is created during the check unless the setting is switched
    ''' on.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Gibt an, ob bei der Geldwäscheüberprüfung ein Ereignis angelegt wird, in dem die überprüften Listen hinterlegt sind")>
    Public Property CreatePepEventOnCheck As New clDBPropertyBoolean("CreatePepEventOnCheck", False)

    <Category("Allgemein")>
    <Description("Gibt den Bericht an, der zusätzlich bei der Geldwäscheüberprüfung zum Ereignis gedruckt werden soll, in dem weitere Details enthalten sind.")>
    Public Property PepCheckReport As New clDBPropertyString("PepCheckReport", "")

    ''' <summary>
    ''' Saved under the key "ColorScheme", while the property is named ColorSchemeProperty. The name
    ''' ColorScheme is taken by the read-only display property below. HiddenSetting marks it apart
    ''' from the visible entries.
    ''' </summary>
    <Category("System")>
    <Description("Legt das aktuelle Farbschema fest")>
    <HiddenSetting>
    Public Property ColorSchemeProperty As New clDBPropertyString("ColorScheme", "")

    ''' <summary>
    ''' Read-only text shown in the property grid. Changes go through the ColorSchemeSettingsEditor
    ''' named in the Editor attribute, and the value is kept in ColorSchemeProperty.
    ''' </summary>
    <Category("Allgemein")>
    <Description("Einstellungen für das Farbschema")>
    <Editor("eAgentur.ColorSchemeSettingsEditor", GetType(Drawing.Design.UITypeEditor))>
    Public ReadOnly Property ColorScheme As String
        Get
            ' Parses the stored XML into a clColorScheme each time the property is read, so the
            ' summary always reflects the current stored value.
            Dim cScheme = clSettings.clColorScheme.FromXML(ColorSchemeProperty.Value)
            ' Builds a single summary line from the scheme name and its performance mode. The text
            ' is for display only and is not parsed back.
            Return $"Ausgewähltes Farbschema: {cScheme.ColorScheme},PerformanceMode: {cScheme.PerformanceMode}"
        End Get
    End Property

#Region "Flächeneinheit"
    ''' <summary>
    ''' Passes the stored string straight through. clAreaUnitListTypeConverter supplies the values
    ''' that can be picked in the grid.
    ''' </summary>
    <Category("Assetmanagement")>
    <Description("Standard Maßeinheit für Flächenangaben, z.B. die Fläche einer Wohnung oder einer Immobilie.")>
    <TypeConverter(GetType(clAreaUnitListTypeConverter))>
    Public Property DefaultAreaUnit() As String
        Get
            Return _DefaultAreaUnit.Value
        End Get
        Set(value As String)
            _DefaultAreaUnit.Value = value
        End Set
    End Property
#End Region

#Region "Forecast"
    ''' <summary>
    ''' The default allows 8 forecast calculation threads to run in parallel.
    ''' </summary>
    <Category("Assetmanagement")>
    <Description("Maximale Anzahl von parallelen Threads bei der Mietentwicklung-Forecast Berechnung.")>
    Public Property RentForecastCalcMaxThreads As New clDBPropertyInt("RentForecastCalcMaxThreads", 8)

    ''' <summary>
    ''' The forecast data keys are plain integers. The four rent-adjustment keys start at 600002000
    ''' and go up in steps of 100.
    ''' </summary>
    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Mietanpassung Indexmiete.")>
    Public Property TSDataKeyIndexedRent As New clDBPropertyInt("TSDataKeyIndexedRent", 600002000)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Mietanpassung Staffelmiete.")>
    Public Property TSDataKeyGraduatedRent As New clDBPropertyInt("TSDataKeyGraduatedRent", 600002100)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Mietanpassung Mietspiegel.")>
    Public Property TSDataKeyRentalIndex As New clDBPropertyInt("TSDataKeyRentalIndex", 600002200)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Mietanpassung Vergleichsmiete.")>
    Public Property TSDataKeyComparativeRent As New clDBPropertyInt("TSDataKeyComparativeRent", 600002300)

    ''' <summary>
    ''' The sum and difference keys that follow are consecutive, from 600002700 for the old €/m²
    ''' value through 600002706 for the rent cap.
    ''' </summary>
    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: alter Wert in €/m².")>
    Public Property TSDataKeySumOldSqm As New clDBPropertyInt("TSDataKeySumOldSqm", 600002700)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: neuer Wert in €/m².")>
    Public Property TSDataKeySumNewSqm As New clDBPropertyInt("TSDataKeySumNewSqm", 600002701)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Gesamtmiete alt.")>
    Public Property TSDataKeySumOld As New clDBPropertyInt("TSDataKeySumOld", 600002702)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Gesamtmiete neu.")>
    Public Property TSDataKeySumNew As New clDBPropertyInt("TSDataKeySumNew", 600002703)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Gesamtmiete Anpassung.")>
    Public Property TSDataKeyDifferenceSqm As New clDBPropertyInt("TSDataKeyDifferenceSqm", 600002704)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: Ist-Miete gesamt; obere Grenze der gelesenen Schlüssel.")>
    Public Property TSDataKeyNewRent As New clDBPropertyInt("TSDataKeyNewRent", 600002705)

    <Category("Assetmanagement")>
    <Description("Datenschlüssel der Zeitreihe für den Mietentwicklung-Forecast: genutzte Kappungsgrenze in %.")>
    Public Property TSDataKeyRentCap As New clDBPropertyInt("TSDataKeyRentCap", 600002706)

#End Region

    ''' <summary>
    ''' Defaults to False, so booking exports keep their signs unless this is switched on.
    ''' </summary>
    <Category("Buchungssystem")>
    <Description("Gibt an, ob der Buchungsexport gedrehte Vorzeichen liefern soll.")>
    Public Property ExportBuchungenNegieren As New clDBPropertyBoolean("ExportBuchungenNegieren", False)

    <Category("Buchungssystem")>
    <Description("Gibt an, ob die Verbindlichkeiten ggü. den Anlegern positiv oder negativ sind. Basis für die Erstellung von Auszahlungen.")>
    Public Property VerbindlichkeitenAnlegerPositiv As New clDBPropertyBoolean("VerbindlichkeitenAnlegerPositiv", True)

    ''' <summary>
    ''' GOBSModus and GOBSEnforceAmountNonZero both default to True, so new databases start with the
    ''' checks and the zero-amount rule switched on.
    ''' </summary>
    <Category("Buchungssystem")>
    <Description("Schaltet die GOBS-Prüfungen für die Datenbank ein.")>
    Public Property GOBSModus As New clDBPropertyBoolean("GOBSModus", True)

    <Category("Buchungssystem")>
    <Description("Im GOBS-Modus sind Buchungen mit dem Wert 0 nicht erlaubt.")>
    Public Property GOBSEnforceAmountNonZero As New clDBPropertyBoolean("GOBSEnforceAmountNonZero", True)

    <Category("Buchungssystem")>
    <Description("Schaltet die Ratennummer bei Sollbuchungen ein.")>
    Public Property ShowNoOfRate As New clDBPropertyBoolean("ShowNoOfRate", False)

    ''' <summary>
    ''' Built with the setting name only, so its default comes from the one-argument
    ''' clDBPropertyString constructor.
    ''' </summary>
    <Category("Buchungssystem")>
    <Description("Zusätzliche Felder für den Export der Buchhaltungsdaten. (z.B. 20009,20003)")>
    Public Property AdditionalFieldsForExport As New clDBPropertyString("AdditionalFieldsForExport")

    ''' <summary>
    ''' Carries both DeprecatedSetting and ConfigmanagementSetting. It keeps its stored key, with
    ''' that spelling, so values already saved under that name are still found.
    ''' </summary>
    <Category("Buchungssystem")>
    <Description("Zusätzliche Felder, die in den Berechnungsparametern nach einem Berechnungslauf noch geändert werden dürfen (Achtung: nur CustomFelder verwenden). (z.B. 6I050,6I051)")>
    <DeprecatedSetting>
    <ConfigmanagementSetting>
    Public Property AdditonalAllowedChangeFieldsAfterCalcRun As New clDBPropertyString("AdditonalAllowedChangeFieldsAfterCalcRun")

    <Category("Buchungssystem")>
    <Description("Schaltet die vereinfachte Verbuchung von Sollstellungen ein. (Zuweisung mit einer Importbuchung)")>
    Public Property SollTransSimpleMode As New clDBPropertyBoolean("SollTransSimpleMode", False, True)

    ''' <summary>
    ''' The description gives the unit as seconds; the default is 5.
    ''' </summary>
    <Category("Buchungssystem")>
    <Description("Wartezeit bei Fehlern im Autospeichern-Modus bei Buchungen zuweisen. (z.B. 5 Sekunden)")>
    Public Property AutoSaveTimeOut As New clDBPropertyInt("AutoSaveTimeOut", 5)


    ''' <summary>
    ''' Passes the stored lookup key through unchanged. clBookingReasonListTypeConverter supplies
    ''' the choices shown in the grid.
    ''' </summary>
    <Category("Buchungssystem")>
    <Description("Standard Buchungsanlass für Buchungsdatensätze, setzt den Wert des Feldes BD_Anlass auf den eingestellten Key aus der Lookupliste ""BerechnungAnlass""")>
    <TypeConverter(GetType(clBookingReasonListTypeConverter))>
    Public Property StandardBookingReason() As String
        Get
            Return _StandardBookingReason.Value
        End Get
        Set(value As String)
            _StandardBookingReason.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a lookup entry to its Key string, which fits a projection over a lookup list's entries.
    ''' It does no null check, so a Nothing entry fails when Key is read.
    ''' </summary>
    Private Shared Function LookupEntryToKeyString(lookupEntry As clLookupList.clLookupEntry) As String
        Return lookupEntry.Key
    End Function

    <Category("Buchungssystem")>
    <Description("Zeigt die Fremdwährungsfelder im Stapelbuchungsdialog an.")>
    Public Property ShowForeignCurrencyFields As New clDBPropertyBoolean("ShowForeignCurrencyFields", False, True)

    ''' <summary>
    ''' Defaults to False, so receipts are kept in the file system unless this is switched on.
    ''' </summary>
    <Category("Belege")>
    <Description("Belege (z.B. Provisionsbelege) in der Datenbank ablegen (true) oder im Dateistystem unter %ReceiptsPath%")>
    Public Property StoreReceiptsInDatabase As New clDBPropertyBoolean("StoreReceiptsInDatabase", False)

    ''' <summary>
    ''' Stored as free text. Several branch names go in one comma-separated string, and an empty
    ''' default means no branch is set.
    ''' </summary>
    <Category("Konfigurationsmanagement")>
    <Description("Name der Produktionsart / Branches (z.B. master (=Produktion), test, dev)(Kommagetrennt sind mehrere Branches möglich), ändert den Modus der ""Anpassungs-Sicherung"" wenn befüllt")>
    Public Property ConfigurationType As New clDBPropertyString("ConfigurationType", "")

    ''' <summary>
    ''' Holds the commit hash as text, with an empty default.
    ''' </summary>
    <Category("Konfigurationsmanagement")>
    <Description("SHA1-Hash des letzten ausgecheckten Commits")>
    Public Property ConfigurationHead As New clDBPropertyString("ConfigurationHead", "")


#End Region
End Class
