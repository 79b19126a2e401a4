Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Linq.Expressions
Imports eAgentur.clCMS
Imports eAgentur.mdEnumsEx
Imports eAgentur.mdPublicEnums
Imports eAgentur.clUpdate


Partial Public Class clDBProperties

#Region "Import"
    ''' <summary>
    ''' Only modes 1, 2 and 3 are described, but the property itself accepts any integer.
    ''' </summary>
    ''' <summary>Suchmodus für die Zuweisung der Kontodaten (1: Vertragsnr/Regex im Text, 2: Konto/BLZ Rückwärtssuche (bei MT940 o.ä.), 3: ähnliche Importbuchungen in den letzten 100 Tagen suchen (langsam)</summary>
    <Description("Suchmodus für die Zuweisung der Kontodaten (1: Vertragsnr/Regex im Text, 2: Konto/BLZ Rückwärtssuche (bei MT940 o.ä.), 3: ähnliche Importbuchungen in den letzten 100 Tagen suchen (langsam)")>
    <Category("Import")>
    Public Property ImportAssignFindContractMode As clDBPropertyInt
        Get
            Return _ImportAssignFindContractMode
        End Get
        Set(value As clDBPropertyInt)
            _ImportAssignFindContractMode = value
        End Set
    End Property

    ''' <summary>Automatische Anzeige einer Liste im "Kontodaten zuweisen" Dialog</summary>
    <Description("Automatische Anzeige einer Liste im ""Kontodaten zuweisen"" Dialog")>
    <Category("Import")>
    Public Property ImportAssignTransList As clDBPropertyBoolean
        Get
            Return _ImportAssignTransList
        End Get
        Set(value As clDBPropertyBoolean)
            _ImportAssignTransList = value
        End Set
    End Property


    ''' <summary>
    ''' Worked number: for a payment of 2,000, 1.5 % is 30, the same amount as the fixed example
    ''' threshold in ImportAssignFeeFix.
    ''' </summary>
    ''' <summary>Prozentsatz (Schwelle) für die automatische Berücksichtigung von RLS-Gebühren (z.B. 1,5%)</summary>
    <Description("Prozentsatz (Schwelle) für die automatische Berücksichtigung von RLS-Gebühren (z.B. 1,5%)")>
    <Category("Import")>
    Public Property ImportAssignFeePercent As clDBPropertyDouble
        Get
            Return _ImportAssignFeePercent
        End Get
        Set(value As clDBPropertyDouble)
            _ImportAssignFeePercent = value
        End Set
    End Property


    ''' <summary>Währungswert (Schwelle) für die automatische Berücksichtigung von RLS-Gebühren (z.B. 30€)</summary>
    <Description("Währungswert (Schwelle) für die automatische Berücksichtigung von RLS-Gebühren (z.B. 30€)")>
    <Category("Import")>
    Public Property ImportAssignFeeFix As clDBPropertyDouble
        Get
            Return _ImportAssignFeeFix
        End Get
        Set(value As clDBPropertyDouble)
            _ImportAssignFeeFix = value
        End Set
    End Property

    ''' <summary>Beim Import von Bankdaten (MT940/STA/CAMT) werden nur Buchungen importiert die lückenlos an die bisherigen Daten anschließen.</summary>
    <Description("Beim Import von Bankdaten (MT940/STA/CAMT) werden nur Buchungen importiert die lückenlos an die bisherigen Daten anschließen.")>
    <Category("Import")>
    Public Property ImportSTAWithConsistencyCheck As clDBPropertyBoolean
        Get
            Return _ImportSTAWithConsistencyCheck
        End Get
        Set(value As clDBPropertyBoolean)
            _ImportSTAWithConsistencyCheck = value
        End Set
    End Property

    ''' <summary>
    ''' The date is an eight-digit integer, year * 10000 + month * 100 + day. Comparing two such
    ''' values numerically orders them by date.
    ''' </summary>
    ''' <summary>Beim Import von Bankdaten (MT940/STA/CAMT) werden nur Buchungen ab diesem Datum importiert. (yyyyMMdd)</summary>
    <Description("Beim Import von Bankdaten (MT940/STA/CAMT) werden nur Buchungen ab diesem Datum importiert. (yyyyMMdd)")>
    <Category("Import")>
    Public Property ImportSTAFromDate As clDBPropertyInt
        Get
            Return _ImportSTAFromDate
        End Get
        Set(value As clDBPropertyInt)
            _ImportSTAFromDate = value
        End Set
    End Property

#End Region

#Region "Mailversand"

    ''' <summary>
    ''' All SMTP settings live in this one string, which clSettings.clSMTPSettings parses. It is
    ''' edited through SMTPSettingsEditor rather than as plain text.
    ''' </summary>
    ''' <summary>Einstellungen für den Versand von Mails</summary>
    <Description("Einstellungen für den Versand von Mails")>
    <Category("Mailversand")>
    <Editor("eAgentur.SMTPSettingsEditor", GetType(UITypeEditor))>
    Public Property SMTPSettings As clDBPropertyString
        Get
            Return _SMTPSettings
        End Get
        Set(value As clDBPropertyString)
            _SMTPSettings = value
        End Set
    End Property

    ''' <summary>
    ''' This parses all SMTP settings on every call just to pick the default one.
    ''' </summary>
    Public Function GetDefaultSMTPSetting() As clSettings.clSMTPSetting
        Return GetSMTPSettings().GetDefaultSetting()
    End Function

    Public Function GetSMTPSettings() As clSettings.clSMTPSettings
        ' Each call parses the current SMTPSettings string into a new object. A change to the
        ' setting is therefore seen by the next call, and callers do not share an instance.
        Return New clSettings.clSMTPSettings(SMTPSettings.StringValue)
    End Function

    ''' <summary>Empfängeradresse für jegliche ausgehende Mail.</summary>
    <Description("Empfängeradresse für jegliche ausgehende Mail.")>
    <Category("Mailversand")>
    Public Property AlwaysBCCTo As clDBPropertyString
        Get
            Return _AlwaysBCCTo
        End Get
        Set(value As clDBPropertyString)
            _AlwaysBCCTo = value
        End Set
    End Property

    ''' <summary>Liste mit Absender-E-Mail-Adressen, die von den Benutzern in Outlook verwendet werden können.</summary>
    <Description("Liste mit Absender-E-Mail-Adressen, die von den Benutzern in Outlook verwendet werden können.")>
    <Category("Mailversand")>
    Public Property OutlookAllowedFromAddresses As clDBPropertyString
        Get
            Return _OutlookAllowedFromAddresses
        End Get
        Set(value As clDBPropertyString)
            _OutlookAllowedFromAddresses = value
        End Set
    End Property

    ''' <summary>Anzahl der SMS, die bei einem Aufruf übermittelt werden.</summary>
    <Description("Anzahl der SMS, die bei einem Aufruf übermittelt werden.")>
    <Category("Mailversand")>
    Public Property SMSMaxBulkSize As clDBPropertyInt
        Get
            Return _SMSMaxBulkSize
        End Get
        Set(value As clDBPropertyInt)
            _SMSMaxBulkSize = value
        End Set
    End Property

    ''' <summary>E-Mails nicht direkt per SMTP sondern über die Auftragsliste versenden</summary>
    <Description("E-Mails nicht direkt per SMTP sondern über die Auftragsliste versenden")>
    <Category("Mailversand")>
    Public Property UseSpoolerToSendEMails As clDBPropertyBoolean
        Get
            Return _UseSpoolerToSendEMails
        End Get
        Set(value As clDBPropertyBoolean)
            _UseSpoolerToSendEMails = value
        End Set
    End Property

    ''' <summary>
    ''' The delay is given in seconds, so 900 is 15 minutes and 86400 is one day.
    ''' </summary>
    ''' <summary>Standard-Verzögerung für den E-Mail-Versand über die Auftragsliste (UseSpoolerToSendEMails) in Sekunden. 3600 = 1 Stunde</summary>
    <Description("Standard-Verzögerung für den E-Mail-Versand über die Auftragsliste (UseSpoolerToSendEMails) in Sekunden. 3600 = 1 Stunde")>
    <Category("Mailversand")>
    Public Property SpooledMailSendDelay As clDBPropertyInt
        Get
            Return _SpooledMailSendDelay
        End Get
        Set(value As clDBPropertyInt)
            _SpooledMailSendDelay = value
        End Set
    End Property
#End Region

#Region "Oberfläche"

    ''' <summary>Jede Zeile enthält eine Liste von Feldern die als Standardansicht für diese Tabelle definiert sind. (Verwendung für Combobox 'list,50') o.ä.)</summary>
    <Description("Jede Zeile enthält eine Liste von Feldern die als Standardansicht für diese Tabelle definiert sind. (Verwendung für Combobox 'list,50') o.ä.)")>
    <Category("Oberfläche")>
    <Editor("System.Windows.Forms.Design.StringArrayEditor, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(UITypeEditor))>
    Public Property DefaultComboBoxLists As String()
        Get
            ' The whole setting is one string with one table per CRLF-separated line. Empty lines
            ' are dropped, and lines separated only by LF are not split apart.
            Return _DefaultComboBoxLists.Value.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        End Get
        Set(value As String())
            ' Empty array elements are written into the string but disappear on the next read.
            _DefaultComboBoxLists.Value = String.Join(vbCrLf, value)
        End Set
    End Property

    ''' <summary>Entnimmt die Werteliste für eine bestimmte Tabelle</summary>
    Default Public ReadOnly Property DefaultComboBoxList(strTableID As String, Optional bOmitFirstField As Boolean = False, Optional bEnsureKeyFieldAtFirstPos As Boolean = False) As String
        Get
            Dim strTmp As String

            ' Each stored line must start with the five-character table ID. Only the first
            ' matching line is used, so a later duplicate for the same table is ignored. When no
            ' line matches, Array.Find returns Nothing.
            strTmp = Array.Find(DefaultComboBoxLists, Function(s) s.Substring(0, 5) = strTableID)
            ' A match shorter than five characters after trimming counts as no entry, so the
            ' built-in defaults are consulted instead.
            If mdToolsPrivate.Trim(strTmp).Length < 5 Then
                ' The built-in list is split without dropping empty entries, unlike the stored
                ' list. Again only its first line for the table counts.
                strTmp = Array.Find(_DefaultComboBoxLists_Default.Split(New String() {vbCrLf}, StringSplitOptions.None), Function(s) s.Substring(0, 5) = strTableID)
                ' When the built-in list knows the table, its line is appended to the stored
                ' setting. Reading this property therefore changes DefaultComboBoxLists, and later
                ' reads find the line there.
                If mdToolsPrivate.Trim(strTmp).Length >= 5 Then
                    Dim arrLists As String() = DefaultComboBoxLists
                    ' In Visual Basic the number in the declaration is the upper index, so this
                    ' array has one more slot than arrLists. With three stored lines it gets four
                    ' slots, and index 3 receives the default line.
                    Dim arrNew As String() = New String(arrLists.Length) {}
                    Array.Copy(arrLists, arrNew, arrLists.Length)
                    arrNew(arrNew.Length - 1) = strTmp
                    ' The assignment goes through the property setter, which joins the lines with
                    ' CRLF into _DefaultComboBoxLists.Value.
                    DefaultComboBoxLists = arrNew
                Else
                    ' Neither source has the table, so the result is the table ID followed by
                    ' "000".
                    strTmp = strTableID & "000"
                End If
            End If
            ' Feld1 überspringen wenn gefordert
            If bOmitFirstField AndAlso strTmp.Length > 5 Then strTmp = strTmp.Substring(6)
            ' The check looks at characters 2 to 4 of the current text. Example with
            ' bOmitFirstField: "T0001,ab123,ab456" becomes "ab123,ab456". Since "123" is not
            ' "000", the result is "T0001000,ab123,ab456".
            If bEnsureKeyFieldAtFirstPos AndAlso strTmp.Substring(2, 3) <> "000" Then strTmp = strTableID & "000," & strTmp
            ' Assigning to the property name sets the value the getter returns.
            DefaultComboBoxList = strTmp
        End Get
    End Property

    ''' <summary>Entnimmt die Werteliste für eine bestimmte Tabelle als String-Array</summary>
    <Browsable(False)>
    Public ReadOnly Property DefaultListFields(strTableID As String, Optional bEnsureKeyFieldAtFirstPos As Boolean = False) As String()
        Get
            ' The first field is always omitted here, so the leading table ID of the stored line
            ' is not among the returned names. The split is on commas only and does not trim
            ' spaces.
            Return DefaultComboBoxList(strTableID, True, bEnsureKeyFieldAtFirstPos).Split(","c)
        End Get
    End Property

    ''' <summary>Schaltet die Sicherheitsabfrage bei nicht gespeicherten Änderungen aus.</summary>
    <Description("Schaltet die Sicherheitsabfrage bei nicht gespeicherten Änderungen aus.")>
    <Category("Oberfläche")>
    Public Property DiscardWithoutQuestion As clDBPropertyBoolean
        Get
            Return _DiscardWithoutQuestion
        End Get
        Set(value As clDBPropertyBoolean)
            _DiscardWithoutQuestion = value
        End Set
    End Property

    ''' <summary>Schaltet die Sicherheitsabfrage beim löschen von Datensätze in MasterDetail aus.</summary>
    <Description("Schaltet die Sicherheitsabfrage beim löschen von Datensätze in MasterDetail aus.")>
    <Category("Oberfläche")>
    Public Property MasterDetailDeleteWithoutQuestion As clDBPropertyBoolean
        Get
            Return _MasterDetailDeleteWithoutQuestion
        End Get
        Set(value As clDBPropertyBoolean)
            _MasterDetailDeleteWithoutQuestion = value
        End Set
    End Property

    ''' <summary>Schaltet die Anzeige der geänderten Daten im Speicherndialog ein und aus.</summary>
    <Description("Schaltet die Anzeige der geänderten Daten im Speicherndialog ein und aus.")>
    <Category("Oberfläche")>
    Public Property ListChangesInSaveDialog As clDBPropertyBoolean
        Get
            Return _ListChangesInSaveDialog
        End Get
        Set(value As clDBPropertyBoolean)
            _ListChangesInSaveDialog = value
        End Set
    End Property

    ''' <summary>Gibt die Anzahl der Elemente des Suchbaums an bei denen der Baum im Standardverhalten aufgeklappt wird.</summary>
    <Description("Gibt die Anzahl der Elemente des Suchbaums an bei denen der Baum im Standardverhalten aufgeklappt wird.")>
    <Category("Oberfläche")>
    Public Property TreeExpandWhenLessThanItems As clDBPropertyInt
        Get
            Return _TreeExpandWhenLessThanItems
        End Get
        Set(value As clDBPropertyInt)
            _TreeExpandWhenLessThanItems = value
        End Set
    End Property

    ''' <summary>Gibt die Anzahl der Elemente des Suchbaums an die beim Start geladen werden.</summary>
    <Description("Gibt die Anzahl der Elemente des Suchbaums an die beim Start geladen werden.")>
    <Category("Oberfläche")>
    Public Property TreeInitialItemCount As clDBPropertyInt
        Get
            Return _TreeInitialItemCount
        End Get
        Set(value As clDBPropertyInt)
            _TreeInitialItemCount = value
        End Set
    End Property

    ''' <summary>Gibt die Anzahl der Elemente an die maximal im Menu "letzte Elemente" angzeigt werden.</summary>
    <Description("Gibt die Anzahl der Elemente an die maximal im Menu ""letzte Elemente"" angzeigt werden.")>
    <Category("Oberfläche")>
    Public Property MenuRecentItemsMax As clDBPropertyInt
        Get
            Return _MenuRecentItemsMax
        End Get
        Set(value As clDBPropertyInt)
            _MenuRecentItemsMax = value
        End Set
    End Property


    ''' <summary>Steuert ob beim Tippen oder erst bei Bestätigung (Enter oder Suchbutton) gesucht wird.  true = Suche beim Tippen, false = Suche erst bei Bestätigung, nur für starke Server</summary>
    <Description("Steuert ob beim Tippen oder erst bei Bestätigung (Enter oder Suchbutton) gesucht wird.  true = Suche beim Tippen, false = Suche erst bei Bestätigung, nur für starke Server")>
    <Category("Oberfläche")>
    Public Property EnableQuickSearch As clDBPropertyBoolean
        Get
            Return _EnableQuickSearch
        End Get
        Set(value As clDBPropertyBoolean)
            _EnableQuickSearch = value
        End Set
    End Property

    ''' <summary>Optimiert die Suchabfragen auf SQL-Ebene</summary>
    <Description("Optimiert die Suchabfragen auf SQL-Ebene")>
    <Category("Oberfläche")>
    Public Property OptimizeSearchQueries As clDBPropertyBoolean
        Get
            Return _OptimizeSearchQueries
        End Get
        Set(value As clDBPropertyBoolean)
            _OptimizeSearchQueries = value
        End Set
    End Property

    ''' <summary>Custom-Form, die das Quick-Find Fenster ersetzt</summary>
    <Description("Custom-Form, die das Quick-Find Fenster ersetzt")>
    <Category("Oberfläche")>
    Public Property QuickFindCustomForm As clDBPropertyString
        Get
            Return _QuickFindCustomForm
        End Get
        Set(value As clDBPropertyString)
            _QuickFindCustomForm = value
        End Set
    End Property

    ''' <summary>Experimentell: Wenn aktiv, werden Zeichen mit Diakritische Zeichen wie Àà Èè Ìì Òò Ùù als identisch zu Aa Ee Ii Oo Uu behandelt, was die Suche vereinfacht</summary>
    <Description("Experimentell: Wenn aktiv, werden Zeichen mit Diakritische Zeichen wie Àà Èè Ìì Òò Ùù als identisch zu Aa Ee Ii Oo Uu behandelt, was die Suche vereinfacht")>
    <Category("Oberfläche")>
    Public Property DiacriticTolerantSearching As clDBPropertyBoolean
        Get
            Return _DiacriticTolerantSearching
        End Get
        Set(value As clDBPropertyBoolean)
            _DiacriticTolerantSearching = value
        End Set
    End Property

    ''' <summary>
    ''' This value is in milliseconds, unlike SpooledMailSendDelay, which is in seconds.
    ''' </summary>
    ''' <summary>Suchfelder: Zeit nach der automatisch gesucht wird (Millisekunden, Standard = 500ms)</summary>
    <Description("Suchfelder: Zeit nach der automatisch gesucht wird (Millisekunden, Standard = 500ms)")>
    <Category("Oberfläche")>
    Public Property SearchTextBoxTimeout As clDBPropertyInt
        Get
            Return _SearchTextBoxTimeout
        End Get
        Set(value As clDBPropertyInt)
            _SearchTextBoxTimeout = value
        End Set
    End Property


    ''' <summary>Gibt an für welchen Bereich die Einstellung LiveSystemPrimaryColor gelten soll.</summary>
    <Description("Gibt an für welchen Bereich die Einstellung LiveSystemPrimaryColor gelten soll.")>
    <Category("Oberfläche")>
    Public Property LiveSystemPrimaryColorUsage As enLiveSystemPrimaryColorUsage
        Get
            ' The enum is kept in an integer setting, so the stored number is the enum member's
            ' value. Renumbering enLiveSystemPrimaryColorUsage changes what values already saved
            ' in a database mean.
            Return _LiveSystemPrimaryColorUsage.Value
        End Get
        Set(value As enLiveSystemPrimaryColorUsage)
            _LiveSystemPrimaryColorUsage.Value = value
        End Set
    End Property

    ''' <summary>Systemfarbe für mimevelLive</summary>
    <Description("Systemfarbe für mimevelLive"), Category("Oberfläche")>
    Public Property LiveSystemPrimaryColor As clDBPropertyString
        Get
            Return _LiveSystemPrimaryColor
        End Get
        Set(value As clDBPropertyString)
            _LiveSystemPrimaryColor = value
        End Set
    End Property

    ''' <summary>Systemfarbe für mimevelLive-Erfolgsmeldungen</summary>
    <Description("Systemfarbe für mimevelLive-Erfolgsmeldungen"), Category("Oberfläche")>
    Public Property LiveSystemSuccessColor As clDBPropertyString
        Get
            Return _LiveSystemSuccessColor
        End Get
        Set(value As clDBPropertyString)
            _LiveSystemSuccessColor = value
        End Set
    End Property

    ''' <summary>Systemfarbe für mimevelLive-Fehlermeldungen</summary>
    <Description("Systemfarbe für mimevelLive-Fehlermeldungen"), Category("Oberfläche")>
    Public Property LiveSystemErrorColor As clDBPropertyString
        Get
            Return _LiveSystemErrorColor
        End Get
        Set(value As clDBPropertyString)
            _LiveSystemErrorColor = value
        End Set
    End Property


    ''' <summary>Systemfarbe für mimevelLive-Warnmeldungen</summary>
    <Description("Systemfarbe für mimevelLive-Warnmeldungen"), Category("Oberfläche")>
    Public Property LiveSystemWarningColor As clDBPropertyString
        Get
            Return _LiveSystemWarningColor
        End Get
        Set(value As clDBPropertyString)
            _LiveSystemWarningColor = value
        End Set
    End Property

    ''' <summary>Systemfarbe für mimevelLive-Info-Meldungen</summary>
    <Description("Systemfarbe für mimevelLive-Info-Meldungen"), Category("Oberfläche")>
    Public Property LiveSystemInfoColor As clDBPropertyString
        Get
            Return _LiveSystemInfoColor
        End Get
        Set(value As clDBPropertyString)
            _LiveSystemInfoColor = value
        End Set
    End Property

    ''' <summary>mimevelLive-Diagrammfarben</summary>
    <Description("mimevelLive-Diagrammfarben"), Category("Oberfläche")>
    Public Property LiveChartColors As clDBPropertyString
        Get
            Return _LiveChartColors
        End Get
        Set(value As clDBPropertyString)
            _LiveChartColors = value
        End Set
    End Property

    ''' <summary>Konfiguration, welche Felder in den dafür vergesehenen Platzhaltern auf den Standardoberflächen angezeigt werden.</summary>
    <Description("Konfiguration, welche Felder in den dafür vergesehenen Platzhaltern auf den Standardoberflächen angezeigt werden."), Category("Oberfläche")>
    <Editor("eAgentur.AdditionalDataConfigurationEditor", GetType(UITypeEditor))>
    <ConfigmanagementSetting>
    Public Property AdditionalDataConfiguration As clDBPropertyString
        Get
            Return _AdditionalDataConfiguration
        End Get
        Set(value As clDBPropertyString)
            _AdditionalDataConfiguration = value
        End Set
    End Property

    ''' <summary>Erlaubte Standard-Listen in mimevelLive. Diese Listen sind außerhalb von Apps zugänglich.</summary>
    <Description("Erlaubte Standard-Listen in mimevelLive. Diese Listen sind außerhalb von Apps zugänglich."), Category("Oberfläche")>
    Public Property MimevelLiveAllowedDefaultLists As clDBPropertyString
        Get
            Return _MimevelLiveAllowedDefaultLists
        End Get
        Set(value As clDBPropertyString)
            _MimevelLiveAllowedDefaultLists = value
        End Set
    End Property

    ''' <summary>Systemtitle für mimevelLive</summary>
    <Description("Systemtitle für mimevelLive"), Category("Oberfläche")>
    Public Property SystemTitle As clDBPropertyString
        Get
            Return _SystemTitle
        End Get
        Set(value As clDBPropertyString)
            _SystemTitle = value
        End Set
    End Property

    ''' <summary>Kundenname für mimevelLive</summary>
    <Description("Kundenname für mimevelLive"), Category("Oberfläche")>
    Public Property CustomerName As clDBPropertyString
        Get
            Return _CustomerName
        End Get
        Set(value As clDBPropertyString)
            _CustomerName = value
        End Set
    End Property

    ''' <summary>Kundenlogo für mimevelLive (Pfad)</summary>
    <Description("Kundenlogo für mimevelLive (Pfad)"), Category("Oberfläche")>
    Public Property CustomerLogoPath As clDBPropertyString
        Get
            Return _CustomerLogoPath
        End Get
        Set(value As clDBPropertyString)
            _CustomerLogoPath = value
        End Set
    End Property

    ''' <summary>Kleines Kundenlogo für mimevelLive bei eingeklapptem Menü (Pfad oder FileSequence)</summary>
    <Description("Kleines Kundenlogo für mimevelLive bei eingeklapptem Menü (Pfad oder FileSequence)"), Category("Oberfläche")>
    Public Property CustomerLogoPathSmall As clDBPropertyString
        Get
            Return _CustomerLogoPathSmall
        End Get
        Set(value As clDBPropertyString)
            _CustomerLogoPathSmall = value
        End Set
    End Property


    ''' <summary>Wenn aktiv, kann die Maske nur gespeichert werden wenn keine Fehler oder Warnungen angezeigt werden.</summary>
    <Description("Wenn aktiv, kann die Maske nur gespeichert werden wenn keine Fehler oder Warnungen angezeigt werden."), Category("Oberfläche")>
    Public Property ValidationErrorsPreventSave As clDBPropertyBoolean
        Get
            Return _ValidationErrorsPreventSave
        End Get
        Set(value As clDBPropertyBoolean)
            _ValidationErrorsPreventSave = value
        End Set
    End Property


    ''' <summary>Wenn deaktiviert wird der Datenbankname dem User nicht mehr angezeigt.</summary>
    <Description("Wenn deaktiviert wird der Datenbankname dem User nicht mehr angezeigt."), Category("Oberfläche")>
    Public Property ShowDBName As clDBPropertyBoolean
        Get
            Return _ShowDBName
        End Get
        Set(value As clDBPropertyBoolean)
            _ShowDBName = value
        End Set
    End Property

    ''' <summary>Alternativer Anzeigename anstatt Datenbankname in der Titelleiste.</summary>
    <Description("Alternativer Anzeigename anstatt Datenbankname in der Titelleiste."), Category("Oberfläche")>
    Public Property DBAltName As clDBPropertyString
        Get
            Return _DBAltName
        End Get
        Set(value As clDBPropertyString)
            _DBAltName = value
        End Set
    End Property

    ''' <summary>Zeigt bei allen Benutzerfeldern den Benutzernamen statt dem Benutzerkürzel an.</summary>
    <Description("Zeigt bei allen Benutzerfeldern den Benutzernamen statt dem Benutzerkürzel an."), Category("Oberfläche")>
    Public Property ShowFullUserName As clDBPropertyBoolean
        Get
            Return _ShowFullUserName
        End Get
        Set(value As clDBPropertyBoolean)
            _ShowFullUserName = value
        End Set
    End Property

    ''' <summary>Aktiviert oder deaktiviert die Standardüberprüfung (Fatca/CRS) zu Meldeverfahren beim Speichern von Personen.</summary>
    <Description("Aktiviert oder deaktiviert die Standardüberprüfung (Fatca/CRS) zu Meldeverfahren beim Speichern von Personen."), Category("Oberfläche"), DeprecatedSetting(), ConfigmanagementSetting()>
    Public Property UseDefaultReportingObligationCheck As clDBPropertyBoolean
        Get
            Return _UseDefaultReportingObligationCheck
        End Get
        Set(value As clDBPropertyBoolean)
            _UseDefaultReportingObligationCheck = value
        End Set
    End Property

#End Region

#Region "Pfade"
    ''' <summary>Verzeichnis in dem die Programmdateien für den Softwareupdate zwischengespeichert werden.</summary>
    <Description("Verzeichnis in dem die Programmdateien für den Softwareupdate zwischengespeichert werden."), Category("Pfade")>
    Public Property UpdatePath As clDBPropertyPath
        Get
            Return _UpdatePath
        End Get
        Set(value As clDBPropertyPath)
            _UpdatePath = value
        End Set
    End Property

    ''' <summary>Initiales Basisverzeichnis für alle Datenablagen (Kann als %DataPath% verwendet werden).</summary>
    <Description("Initiales Basisverzeichnis für alle Datenablagen (Kann als %DataPath% verwendet werden)."), Category("Pfade")>
    Public Property DataPath As clDBPropertyPath
        Get
            Return _DataPath
        End Get
        Set(value As clDBPropertyPath)
            _DataPath = value
        End Set
    End Property

    ''' <summary>Verzeichnis in dem die Berichtsdateien liegen. Dieser Parameter ist für reine .NET-Datenbanken nicht mehr nötig.</summary>
    <Description("Verzeichnis in dem die Berichtsdateien liegen. Dieser Parameter ist für reine .NET-Datenbanken nicht mehr nötig."), Category("Pfade"), DeprecatedSetting()>
    Public Property ReportPath As clDBPropertyPath
        Get
            Return _ReportPath
        End Get
        Set(value As clDBPropertyPath)
            _ReportPath = value
        End Set
    End Property

    ''' <summary>Verzeichnis in dem temporäre Dateien gespeichert werden. (z.B. beim Export von Daten)</summary>
    <Description("Verzeichnis in dem temporäre Dateien gespeichert werden. (z.B. beim Export von Daten)"), Category("Pfade")>
    Public Property TempPath As clDBPropertyPathTemp
        Get
            Return _TempPath
        End Get
        Set(value As clDBPropertyPathTemp)
            _TempPath = value
        End Set
    End Property

    ''' <summary>Verzeichnis in dem Bank Dateien gespeichert werden. (z.B. DTA, Edifact ...)</summary>
    <Description("Verzeichnis in dem Bank Dateien gespeichert werden. (z.B. DTA, Edifact ...)"), Category("Pfade")>
    Public Property PaymentPath As clDBPropertyPath
        Get
            Return _PaymentPath
        End Get
        Set(value As clDBPropertyPath)
            _PaymentPath = value
        End Set
    End Property

    ''' <summary>Verzeichnis in dem die Belege gespeichert werden wenn die Option StoreReceiptsInDatabase false ist. (z.B. Provisionsabrechnung ...)</summary>
    <Description("Verzeichnis in dem die Belege gespeichert werden wenn die Option StoreReceiptsInDatabase false ist. (z.B. Provisionsabrechnung ...)"), Category("Pfade")>
    Public Property ReceiptsPath As clDBPropertyPath
        Get
            Return _ReceiptsPath
        End Get
        Set(value As clDBPropertyPath)
            _ReceiptsPath = value
        End Set
    End Property

    ''' <summary>Verzeichnis in dem Dateien vom Content-System liegen.</summary>
    <Description("Verzeichnis in dem Dateien vom Content-System liegen."), Category("Pfade")>
    Public Property CMSPath As clDBPropertyPath
        Get
            Return _CMSPath
        End Get
        Set(value As clDBPropertyPath)
            _CMSPath = value
        End Set
    End Property

    ''' <summary>Verzeichnis in dem exportierte Dateien liegen. (z.B. bei der Erstellung von DTA-Dateien)</summary>
    <Description("Verzeichnis in dem exportierte Dateien liegen. (z.B. bei der Erstellung von DTA-Dateien)"), Category("Pfade")>
    Public Property ExportPath As clDBPropertyPath
        Get
            Return _ExportPath
        End Get
        Set(value As clDBPropertyPath)
            _ExportPath = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours this property has no XML summary, so the grid text comes only from the
    ''' Description attribute.
    ''' </summary>
    ''' <summary>
    ''' The property accepts any string, and nothing here checks the value against the keywords
    ''' listed in the description.
    ''' </summary>
    <Description("Standard-Ablageort für neue Dateien die archiviert werden  (z.B. Druck mit Archivfunktion, Dokumente aus Ereignissen). 'Filesystem' = Archivpfad, 'S3' = S3, 'ELO' = Elo DMS, 'EASY' = EasyArchiv "), Category("Pfade")>
    Public Property DefaultArchiveStorage As clDBPropertyString
        Get
            Return _DefaultArchiveStorage
        End Get
        Set(value As clDBPropertyString)
            _DefaultArchiveStorage = value
        End Set
    End Property


#End Region

End Class
