' Declares database-backed settings of clDBProperties for configuration management, DMS archiving
' and scanning, and printing. Each setting is a property initialised with a clDBProperty wrapper
' that carries its storage key and default value. The System.ComponentModel Description and
' Category attributes supply the help text and grouping a property grid shows. Markers such as
' WebSynchronizeAttribute(False), ConfigmanagementSetting and DeprecatedSetting tag single
' settings for code that reads those attributes. The POP3 password is exposed as a plain String
' over a separate backing wrapper: it is encrypted on write, decrypted on read, and
' cstrEncryptedPwdMarker tells the two stored forms apart.
Option Explicit On
Option Strict On

Imports eAgentur.Net.Tools
Imports mimevel.einvoice
Imports System.ComponentModel
Imports System.Net.Mail
Imports mimevel.crypto
Imports mimevel.eric
Imports System.Text.RegularExpressions
Imports OutputPro.Core
Imports mimevel.common
Imports Veldevik.Syntax.Parsers.Advanced
Imports eAgentur.Net.BankTools
Imports mimevel.common.csharp
Imports mimevel.interfaces

Partial Public Class clDBProperties

#Region "Eigenschaften"
#Region "Konfigurationsmgmt"
    ''' <summary>
    ''' Eigenschaft
    ''' </summary>
    <System.ComponentModel.Description("Abweichender Owner für abweichendes Repository")> _
    <System.ComponentModel.Category("Konfigurationsmanagement")> _
    Public Property ConfigurationRepositoryOwner As New clDBPropertyString("ConfigurationRepositoryOwner", "")

    ''' <summary>
    ''' ConfigmanagementSetting tags this list as a setting that is itself carried by configuration
    ''' management; the wrapper starts as an empty string.
    ''' </summary>
    <System.ComponentModel.Description("Feldliste für Felder, die nicht über das Konfigurationsmanagement übertragen werden sollen")> _
    <System.ComponentModel.Category("Konfigurationsmanagement")> _
    <ConfigmanagementSetting()> _
    Public Property ConfigurationExcludeFields As New clDBPropertyString("ConfigurationExcludeFields", "")

    ''' <summary>
    ''' Unlike the other Boolean wrappers in this file, this one is built with a third constructor
    ''' argument (True), and DeprecatedSetting sits next to the category in one attribute list.
    ''' </summary>
    <Description("Aktiviert die ID Überprüfung für neue Datensätze aus dem Konfigurationsmanagement")> _
    <Category("Konfigurationsmanagement"), DeprecatedSetting()> _
    Public Property ConfigurationCheckNewKeys As New clDBPropertyBoolean("ConfigurationCheckNewKeys", False, True)

#End Region 'Konfigurationsmgmt

#Region "DMS"
    ''' <summary>
    ''' Defaults to True, so archived documents get a barcode unless the setting is switched off.
    ''' </summary>
    <System.ComponentModel.Description("Druckt auf jedes archivierte Dokument automatisch einen Barcode auf.")> _
    <System.ComponentModel.Category("DMS")> _
    Public Property DMSPrintBarcode As New clDBPropertyBoolean("DMSPrintBarcode", True)

    ''' <summary>
    ''' The size and the two margins that follow are integer millimetre values with defaults of 15,
    ''' 7 and 7.
    ''' </summary>
    <Description("Gibt die Größe des DMS Barcodes in Millimeter an.")> _
    <Category("DMS")> _
    Public Property DMSBarCodeSizeMM As New clDBPropertyInt("DMSBarCodeSizeMM", 15)

    <Description("Gibt den Abstand des Barcodes vom rechten Blattrand in Millimeter an.")> _
    <Category("DMS")> _
    Public Property DMSBarCodeMarginMMRight As New clDBPropertyInt("DMSBarCodeMarginMMRight", 7)

    <Description("Gibt den Abstand des Barcodes vom unteren Blattrand in Millimeter an.")> _
    <Category("DMS")> _
    Public Property DMSBarCodeMarginMMBottom As New clDBPropertyInt("DMSBarCodeMarginMMBottom", 7)

    ''' <summary>
    ''' WebSynchronizeAttribute(False) marks this and the label report name as settings kept out of
    ''' web synchronisation, like the mail server settings further down.
    ''' </summary>
    <Description("Gibt den Namen des Labeldruckers an.")> _
    <Category("DMS")> _
    <WebSynchronizeAttribute(False)>
    Public Property DMSBarCodePrinter As New clDBPropertyString("DMSBarCodePrinter", "Drucker: DYMO*")

    <Description("Gibt den Namen des Berichts für den Labeldruck an.")> _
    <Category("DMS")> _
    <WebSynchronizeAttribute(False)>
    Public Property DMSLabelReportName As New clDBPropertyString("DMSLabelReportName", "DMSLabel")

    ''' <summary>
    ''' Defaults to True, so label printing goes through a metafile unless it is switched off.
    ''' </summary>
    <Description("Wenn aktiv, wird das DMS Label nicht direkt gedruckt, sondern über ein Metafile. Dies behebt einige Inkompatibilitäten bei RDP-Verbindungen und falsche Papiereinstellungen.")> _
    <Category("DMS")> _
    Public Property DMSLabelUseMetafileSpooling As New clDBPropertyBoolean("DMSLabelUseMetafileSpooling", True)

    ''' <summary>
    ''' Kept as one raw string; the empty default supplies no threshold entries at all.
    ''' </summary>
    <Description("Gibt Schwellwerte im Format R,G,B zur Erkennung des Barcodes an. Mehrere Schwellwerte für unterschiedliche Dokumenttypen können mit Semikolon getrennt werden. Beispiel: 50,65,50;70,70,70. Wenn ein vierter Wert angegeben wird, wird dies als eine der folgenden Bildverarbeitungsfunktionen interpretiert: boxcar3, boxcar5, median3, median5. Es handelt sich um Glättungsfilter um 'Löcher' im Barcode bei rauschenden oder schlecht eingestellten Bildern zu schließen. Die Zahl gibt dabei die Größe des Glättungsbereichs in Pixeln an. Größer=langsamer. Boxcar ist schneller, aber median3 ist eher besser als boxcar5.")> _
    <Category("DMS")> _
    Public Property DMSBarcodeScannerThresholdRGB As New clDBPropertyString("DMSBarcodeScannerThresholdRGB", "")

    <Description("Gibt die Anzahl der zu suchenden Barcodes an.")> _
    <Category("DMS")> _
    Public Property DMSBarcodeScannerTryReadNoOfBarCodes As New clDBPropertyInt("DMSBarcodeScannerTryReadNoOfBarCodes", 3)

    ''' <summary>
    ''' Defaults to False, so collective scans are not split unless enabled.
    ''' </summary>
    <Description("Ermöglicht die Bearbeitung von Sammelscans (nur PDF).")> _
    <Category("DMS")> _
    Public Property DMSBarcodeScannerEnableMultipartDocs As New clDBPropertyBoolean("DMSBarcodeScannerEnableMultipartDocs", False)

    ''' <summary>
    ''' Comma-separated type names; the default already lists two entries.
    ''' </summary>
    <Description("Hier können zum Standard QR-Barcode ein oder mehrere zusätzliche Barcode-Typen, nach denen gesucht werden soll, angegeben werden")> _
    <Category("DMS")> _
    Public Property DMSBarcodeScannerAdditionalBarcodeTypes As New clDBPropertyString("DMSBarcodeScannerAdditionalBarcodeTypes", "Qr,Code39")

    <Description("Betreff für neue Ereignisse die direkt eine VertragsNr im Barcode enthalten.")> _
    <Category("DMS")> _
    Public Property DMSBarcodeScannerSubjectForObjectTables As New clDBPropertyString("DMSBarcodeScannerSubjectForObjectTables", "Autoscan")

    ''' <summary>
    ''' The five WebPublicDefaultValue settings give one default per record kind. Only the contract
    ''' variant defaults to True; the person, customer, carer and prospect variants default to
    ''' False.
    ''' </summary>
    <Description("Gibt an, ob automatisch erstellte Personen-Ereignisse (durch Druck und DMS) standardmäßig im Web angezeigt werden.")> _
    <Category("DMS")> _
    <ConfigmanagementSetting()> _
    Public Property DMSArchiveWebPublicDefaultValuePerson As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValuePerson", False)

    <Description("Gibt an, ob automatisch erstellte Kunden-Ereignisse (durch Druck und DMS) standardmäßig im Web angezeigt werden.")> _
    <Category("DMS")> _
    <ConfigmanagementSetting()> _
    Public Property DMSArchiveWebPublicDefaultValueCustomer As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueCustomer", False)

    <Description("Gibt an, ob automatisch erstellte Vertrags-Ereignisse (durch Druck und DMS) standardmäßig im Web angezeigt werden.")> _
    <Category("DMS")> _
    <ConfigmanagementSetting()> _
    Public Property DMSArchiveWebPublicDefaultValueContract As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueContract", True)

    <Description("Gibt an, ob automatisch erstellte Vermittler-Ereignisse (durch Druck und DMS) standardmäßig im Web angezeigt werden.")> _
    <Category("DMS")> _
    <ConfigmanagementSetting()> _
    Public Property DMSArchiveWebPublicDefaultValueCarer As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueCarer", False)

    <Description("Gibt an, ob automatisch erstellte Interessenten-Ereignisse (durch Druck und DMS) standardmäßig im Web angezeigt werden.")> _
    <Category("DMS")> _
    <ConfigmanagementSetting()> _
    Public Property DMSArchiveWebPublicDefaultValueProspect As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueProspect", False)

    ''' <summary>
    ''' Server, username and password for mail intake all default to empty strings and all carry
    ''' WebSynchronizeAttribute(False).
    ''' </summary>
    <Description("Server für den Empfang von E-Mails über das POP3-Protokoll")> _
    <Category("DMS")> <WebSynchronizeAttribute(False)>
    Public Property DMSPOP3Server As New clDBPropertyString("DMSPOP3Server", "")

    <Description("Benutzername für den Empfang von E-Mails")> _
    <Category("DMS")> <WebSynchronizeAttribute(False)>
    Public Property DMSPOP3Username As New clDBPropertyString("DMSPOP3Username", "")

    ''' <summary>
    ''' Public backing wrapper under the key DMSPOP3Password. Reading its Value directly skips
    ''' decryption and returns the stored form, which after any write through DMSPOP3Password is the
    ''' marker followed by ciphertext.
    ''' </summary>
    Public Property _DMSPOP3Password As New clDBPropertyString("DMSPOP3Password", "")

    ''' <summary>
    ''' Entschlüsselt beim Abfragen, verschlüsselt beim Setzen wenn Startet mit "°$:"
    ''' </summary>
    <Description("Passwort für den Empfang von E-Mails"), PasswordPropertyText(True)> _
    <Category("DMS")> <WebSynchronizeAttribute(False)>
    Public Property DMSPOP3Password As String
        Get
            'PasswordPropertyText(True) wird auch gecallt, daher könnte der Wert wieder verschlüsselt in die Datenbank gekommen sein.
            If _DMSPOP3Password.Value.StartsWith(cstrEncryptedPwdMarker) Then
                ' Cuts off exactly the marker's length before decrypting, so only the ciphertext
                ' reaches DecryptSavedPasswordAes. For example, a stored value of marker plus X
                ' yields the decryption of X.
                Return clCryptoAPI.DecryptSavedPasswordAes(_DMSPOP3Password.Value.Substring(cstrEncryptedPwdMarker.Length))
            Else
                ' A stored value without the marker is treated as plain text and returned
                ' unchanged, so a password entered straight into the stored setting still reads
                ' back.
                Return _DMSPOP3Password.Value
            End If
        End Get
        Set(value As String)
            ' Every write is encrypted and prefixed with the marker, an empty string included. The
            ' incoming value is not checked for an existing marker first.
            _DMSPOP3Password.Value = cstrEncryptedPwdMarker & clCryptoAPI.EncryptSavedPasswordAes(value)
        End Set
    End Property



    ''' <summary>
    ''' Empty by default and excluded from web synchronisation, like the POP3 server.
    ''' </summary>
    <Description("Server für den Empfang von E-Mails über das IMAP4-Protokoll. Username und Passwort wird von Pop3 genommen")> _
    <Category("DMS")> <WebSynchronizeAttribute(False)>
    Public Property DMSImap4Server As New clDBPropertyString("DMSImap4Server", "")

    ''' <summary>
    ''' Stored as one comma-separated string with an empty default.
    ''' </summary>
    <Description("Absender-E-Mail-Adresse(n) der Scanner, bei denen immer nur die Anhänge extrahiert werden. Komma-separiert. * für alle Absender, ""EXPORT-ATTACHMENTS"" um zusätzlich alle Anhänge zu exportieren")> _
    <Category("DMS")> <WebSynchronizeAttribute(False)>
    Public Property DMSPOP3ScannerMailAddresses As New clDBPropertyString("DMSPOP3ScannerMailAddresses", "")

    <Description("Mehrfaches hinterlegen eines Abstimmungsergebnis-Dokuments erlauben (Ereignis auf Beteiligungsebene mit DMSTyp=Rückläufer) (Nein = Stimmzettel wird ersetzt)")> _
    <Category("DMS")>
    Public Property DMSPreventDuplicateVotingResultDocuments As New clDBPropertyBoolean("DMSPreventDuplicateVotingResultDocuments", True)

    ''' <summary>
    ''' Integer ceiling with a default of 8.
    ''' </summary>
    <Description("Obergrenze für die Gesamtzahl an Hintergrund-Worker-Threads im Scanmanager. Default=8, tatsächliches Limit ist meist niedriger und von CPUs und Arbeitsspeicher abhängig")> _
    <Category("DMS")>
    Public Property DMSBarcodeScannerMaxThreads As New clDBPropertyInt("DMSBarcodeScannerMaxThreads", 8)

    ''' <summary>
    ''' This setting and the following process state setting store record IDs as strings with fixed
    ''' non-empty defaults.
    ''' </summary>
    <Description("ID des Prozesses, der beim Scannen eines Marketing-Coupons aufgerufen wird.")> _
    <Category("DMS")>
    Public Property DMSMarketingCouponScanProcess As New clDBPropertyString("DMSMarketingCouponScanProcess", "V00000002")

    <Description("ID des Prozesszustandes, der bei der Abarbeitung der Marketingaktionen gesetzt sein muss.")> _
    <Category("DMS")>
    Public Property DMSMarketingCouponWVState As New clDBPropertyString("DMSMarketingCouponWVState", "V00000004")

    ''' <summary>
    ''' Comma-separated table identifiers; the default names three tables.
    ''' </summary>
    <Description("Allen Datensätzen dieser Tabellen kann ein Marketingcoupon zugeordnet werden.")> _
    <Category("DMS")>
    Public Property DMSMarketingCouponAssignTables As New clDBPropertyString("DMSMarketingCouponAssignTables", "10,B0,13")

    ''' <summary>
    ''' A regular expression kept as a string; the empty default means no pattern is configured.
    ''' </summary>
    <Description("RegEx zum Suchen nach Vertrags/Kundennummern z.B. \b(K\d{5}|V\d{6})\b für die Outlook-E-Mail-Zuweisung")> _
    <Category("DMS")>
    Public Property DMSAutoSearchPatterns As New clDBPropertyString("DMSAutoSearchPatterns", "")

    <Description("Gibt den Namen des Berichts Berichts zum anmahnen von angeforderten Dokumenten an")> _
    <Category("DMS")> _
    Public Property DMSRemindDocumentReportName As New clDBPropertyString("DMSRemindDocumentReportName", "")

    <Description("Gibt den Namen des Berichts Berichts zum anfordern von Dokumenten an")> _
    <Category("DMS")> _
    Public Property DMSRequestDocumentReportName As New clDBPropertyString("DMSRequestDocumentReportName", "")

    ''' <summary>
    ''' The default template is built from bracketed placeholders, one of which carries a ":G"
    ''' suffix in the style of a .NET format specifier.
    ''' </summary>
    <Description("Gibt die Form der Metainformationen von Signaturen vor")> _
    <Category("DMS")> _
    Public Property DMSSignatureTextFormat As New clDBPropertyString("DMSSignatureTextFormat", "[SignatureText] [Signer] [TimeStamp:G] [IP]")

#End Region 'DMS

#Region "Druck"

    ''' <summary>
    ''' Zero is the default and stands for the exporter's own resolution rather than a DPI value.
    ''' </summary>
    <Description("Bildauflösung für Activereports PDF Export in DPI. 0 = Default")> _
    <Category("Druck")> _
    Public Property ActiveReportsPDFExportImageResolution As New clDBPropertyInt("ActiveReportsPDFExportImageResolution", 0)

    <Description("Briefpapier-Hintergrundbild als Pixelgrafik statt als EMF-Vektorgrafik einfügen. False = Default")> _
    <Category("Druck")> _
    Public Property ActiveReportsPDFExportStationaryAsBitmap As New clDBPropertyBoolean("ActiveReportsPDFExportStationaryAsBitmap", False)

    ''' <summary>
    ''' Valid values run from 0 to 2; the default of 1 is the middle level.
    ''' </summary>
    <Description("Bildqualität für Activereports PDF Export. 0 Lowest, 1 Medium, 2 Highest")> _
    <Category("Druck")> _
    Public Property ActiveReportsPDFExportImageQuality As New clDBPropertyInt("ActiveReportsPDFExportImageQuality", 1)

    ''' <summary>
    ''' Stored as the integer code of the PDF version, default 11.
    ''' </summary>
    <Description("PDF Version für Activereports PDF Export. PDF/A-1b=11, PDF/A-3a = 18")> _
    <Category("Druck")> _
    Public Property ActiveReportsPDFExportVersion As New clDBPropertyInt("ActiveReportsPDFExportVersion", 11)

    <Description("Bildauflösung für Word-Bericht PDF Export in DPI. 0 = Default (300 DPI)")> _
    <Category("Druck")> _
    Public Property WordReportsPDFExportImageResolution As New clDBPropertyInt("WordReportsPDFExportImageResolution", 0)

    ''' <summary>
    ''' A comma-separated list; with the empty default no document type is routed through the PDF
    ''' renderer.
    ''' </summary>
    <Description("Liste der Dokumenttypen, bei denen ein PDF erzeugt und dieses gedruckt wird statt eines Direktdrucks. Verhindert Unterschiede im Ausdruck. Mögliche Werte: Word,AR")> _
    <Category("Druck")> _
    Public Property PrintTroughPdfRenderer As New clDBPropertyString("PrintTroughPdfRenderer", "") 'UseExportLib , CrystalPrint, CheckItnernalAdobePathes, UsePdfDoc 'Mittels PDF-Renderer gehen und nicht direkt auf das Active Reports Layout Device drucken

    ''' <summary>
    ''' This setting has no initialiser of its own. It forwards to the
    ''' _ActiveReportsLayoutPrinterName wrapper, and the TypeConverter supplies the values the
    ''' property grid offers.
    ''' </summary>
    <Description("Drucker zur Berechnung des Layouts für ActiveReports (TS-Performancefix)")> _
    <Category("Druck")> <TypeConverter(GetType(AvailablePrintersListPropertyConverter))>
    Public Property ActiveReportsLayoutPrinterName As String
        Get
            ' Returns the wrapper's Value as a string.
            Return _ActiveReportsLayoutPrinterName.Value.ToString()
        End Get
        Set(ByVal Wert As String)
            ' Calling ToString on Nothing raises a NullReferenceException, so clearing this
            ' setting has to be done with an empty string.
            _ActiveReportsLayoutPrinterName.Value = Wert.ToString()
        End Set
    End Property

    ''' <summary>
    ''' The default works out to 60 * 60 * 10 = 36000 seconds, which is ten hours of cached paper
    ''' sizes.
    ''' </summary>
    <Description("Bei Druck auf einem Umgeleiteten RDP-Client-Drucker, die angegebene Zeit die Papiergrößen cachen, da der Abruf zeitaufwändig ist")> _
    <Category("Druck")> _
    Public Property ActiveReportsPrintPaperSizesCacheSeconds As New clDBPropertyInt("ActiveReportsPrintPaperSizesCacheSeconds", 60 * 60 * 10)

    ''' <summary>
    ''' A default of 0 means serial prints follow one another without a pause.
    ''' </summary>
    <Description("Zeitabstand in Sekunden zwischen den einzelnen Ausdrucken beim Seriendruck")> _
    <Category("Druck")> _
    Public Property MassActionPrintDelay As New clDBPropertyInt("MassActionPrintDelay", 0)

    ''' <summary>
    ''' Caps parallel report printing at 4 threads by default.
    ''' </summary>
    <Description("Maximale Anzahl von parallelen Threads beim Seriendruck von Berichten.")> _
    <Category("Druck")> _
    Public Property MassActionPrintThreads As New clDBPropertyInt("MassActionPrintThreads", 4)

    ''' <summary>
    ''' This editor choice and the DOCX export flag below are both kept out of web synchronisation.
    ''' </summary>
    <Description("Word 2007 oder neuer als Berichtseditor verwenden")> _
    <Category("Druck")> <webSynchronizeAttribute(False)>
    Public Property UseWord2007AsReportEditor As New clDBPropertyBoolean("UseWord2007AsReportEditor", False)

    <Description("Export Word documents as DOCX (false = old .DOC format)")> _
    <Category("Druck")> <webSynchronizeAttribute(False)>
    Public Property ExportWordAsDocX As New clDBPropertyBoolean("ExportWordAsDocX", True)

    ''' <summary>
    ''' Defaults to False, so archiving stays optional for reports printed from the favourites bar.
    ''' </summary>
    <Description("Erzwingt das Archivieren aller Berichte die über die Favoritenleiste gedruckt werden.")> _
    <Category("Druck")>
    Public Property ForceArchiveReports As New clDBPropertyBoolean("ForceArchiveReports", False)

    ''' <summary>
    ''' Defaults to False, so only the archived document is kept.
    ''' </summary>
    <Description("Zusätzlich zum archivierten Dokument eine editierbare Version speichern, damit diese später u.U. nachbearbeitet werden können.")> _
    <Category("Druck")>
    Public Property ArchiveKeepAdditionalEditableDocument As New clDBPropertyBoolean("ArchiveKeepAdditionalEditableDocument", False) 'Behalte die editierbare Version im Archiv

    ''' <summary>
    ''' The default holds a report name rather than a report ID.
    ''' </summary>
    <Description("Berichtsname oder Berichts-ID des E-Mail-Berichts, der bei Wunschversandart E-Mail verwendet wird, wenn im zu druckenden Hauptbericht kein spezieller 'E-Mail Anschreiben Bericht' eingestellt ist.")> _
    <Category("Druck")>
    Public Property DesiredShippingTypeEMailReport As New clDBPropertyString("DesiredShippingTypeEMailReport", "E-Mail-Anschreiben bei Wunschversand")

#End Region 'Druck

#End Region

    ''' <summary>
    ''' Prefix for encrypted stored passwords; the getter strips exactly its length. If the marker
    ''' is changed, values stored with the old marker no longer match, and the getter returns their
    ''' ciphertext unchanged as if it were plain text.
    ''' </summary>
    Friend Const cstrEncryptedPwdMarker As String = "°$:"

End Class
