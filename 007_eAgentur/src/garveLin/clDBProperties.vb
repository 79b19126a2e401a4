Imports eAgentur
Namespace Global.garveLin
Partial Public Class clDBProperties

#Region "Singleton"
    ''' <summary>
    ''' Notification Key für die Einstellungen
    ''' </summary>
    Public Const cstrSettingsNotificationKey As String = "Settings"
#End Region
#Region "CounterStart"
    ''' <summary>
    ''' None of these fields is initialised here, so each stays Nothing until it is assigned, and
    ''' reading one of its members before then throws a NullReferenceException.
    ''' clDBProperties.clDBPropertyInt and the bare clDBPropertyInt name the same nested type; the
    ''' prefix changes nothing inside this class.
    ''' </summary>
    Private _CounterStartPlanType As clDBProperties.clDBPropertyInt
    Private _CounterStartNavType As clDBProperties.clDBPropertyInt
    Private _MandatorStructureDisplayFields As clDBProperties.clDBPropertyString
    Private _ArchiveDeleteDocumentAfterDays As clDBProperties.clDBPropertyInt
    Private _CodeManagerSuffix As clDBProperties.clDBPropertyString
#End Region
    ''' <summary>
    ''' Soll das Open per Rechtsklick (auf Dokumente) auf einem RDP-Server den Client aufrufen?
    ''' </summary>
    Private _OpenOnRDPClient As clDBPropertyBoolean

    ''' <summary>
    ''' Die in der Datencheck versionsabhängig auf True gesetzten Redirect-Definitionen werden hier mit einer
    ''' Kommaseparierten Liste inkl Fileextension im Backend verwaltet.
    ''' </summary>
    Private _RDPRedirectToClientTypes As clDBPropertyString
#Region "New ERM"
    Private _UseNewAddresses As clDBPropertyBoolean
    Private _UseNewBankAccounts As clDBPropertyBoolean
    Private _UseNewBankAccountUsage As clDBPropertyBoolean
    Private _BankAccountDefaultCurrency As clDBPropertyString
    Private _UseNewCalculation As clDBPropertyBoolean
    Private _UseNewFondsCosts As clDBPropertyBoolean
    Private _UseNewProvBookingSystem As clDBPropertyBoolean
#End Region
    Private _CustomerType As clDBPropertyString
    Private _InternalCode As clDBPropertyString
    Private _DataAcquisitionScript As clDBPropertyString
    Private _NoDataCaching As clDBPropertyBoolean
    ''' <summary>
    ''' Filtert die Datensätze, bei deren AnzeigeFelder Gleichheit besteht
    ''' </summary>
    Private _mstrDeDuplicateFilterFields As clDBPropertyString
    ''' <summary>
    ''' Enthält beim klonen zu ignorierende Feldnamen bei dereb Dedublezierung
    ''' </summary>
    Private _mstrIgnoreFieldsForCloning As clDBPropertyString
    ''' <summary>
    ''' Maximale Anzahl Datensätze die der Ermittelt werden können. 
    ''' </summary>
    Private _DeDuplicateMaxRecords As clDBPropertyInt
    Private _AllowAddNewRecordWithExistingPerson As clDBPropertyBoolean
    Private _CampaignInitialRecipientChecked As clDBPropertyBoolean
    Private _FieldsToAnonymise As clDBPropertyString
    Private _UseNewQueryDesigner As clDBPropertyBoolean
    Private _QueryDesignerCompareItemsMaxRecord As clDBPropertyInt
    Private _UseCentralEvents As clDBPropertyBoolean
    Private _Environment As clDBPropertyString

    ''' <summary>
    ''' Plain String with no property wrapper, unlike its clDBPropertyString partner on the next
    ''' line, which carries the double underscore prefix.
    ''' </summary>
    Private _FieldsForTranslation_Default As String
    Private __FieldsForTranslation As clDBPropertyString

    Private _CreatePepEventOnCheck As clDBPropertyBoolean
    Private _PepCheckReport As clDBPropertyString
    Private _ColorSchemeProperty As clDBPropertyString
    Private _DefaultAreaUnit As clDBPropertyString
    Private _RentForecastCalcMaxThreads As clDBPropertyInt
    Private _ExportBuchungenNegieren As clDBPropertyBoolean
    Private _VerbindlichkeitenAnlegerPositiv As clDBPropertyBoolean
    Private _GOBSModus As clDBPropertyBoolean
    Private _GOBSEnforceAmountNonZero As clDBPropertyBoolean
    Private _ShowNoOfRate As clDBPropertyBoolean
    Private _AdditionalFieldsForExport As clDBPropertyString
    Private _AdditonalAllowedChangeFieldsAfterCalcRun As clDBPropertyString
    Private _SollTransSimpleMode As clDBPropertyBoolean
    Private _AutoSaveTimeOut As clDBPropertyInt
    Private _StandardBookingReason As clDBPropertyString
    Private _ShowForeignCurrencyFields As clDBPropertyBoolean
    Private _StoreReceiptsInDatabase As clDBPropertyBoolean
    Private _ConfigurationType As clDBPropertyString
    Private _ConfigurationHead As clDBPropertyString
    Private _ConfigurationRepositoryOwner As clDBPropertyString
    Private _ConfigurationExcludeFields As clDBPropertyString
    Private _ConfigurationCheckNewKeys As clDBPropertyBoolean
    Private _DMSPrintBarcode As clDBPropertyBoolean
    Private _DMSBarCodeSizeMM As clDBPropertyInt
    Private _DMSBarCodeMarginMMRight As clDBPropertyInt
    Private _DMSBarCodeMarginMMBottom As clDBPropertyInt
    Private _DMSBarCodePrinter As clDBPropertyString
    Private _DMSLabelReportName As clDBPropertyString
    Private _DMSLabelUseMetafileSpooling As clDBPropertyBoolean
    Private _DMSBarcodeScannerThresholdRGB As clDBPropertyString
    Private _DMSBarcodeScannerTryReadNoOfBarCodes As clDBPropertyInt
#Region "Multipart docs"
    Private _DMSBarcodeScannerEnableMultipartDocs As clDBPropertyBoolean
    Private _DMSBarcodeScannerAdditionalBarcodeTypes As clDBPropertyString
    Private _DMSBarcodeScannerSubjectForObjectTables As clDBPropertyString
#End Region
    Private _DMSArchiveWebPublicDefaultValuePerson As clDBPropertyBoolean
    Private _DMSArchiveWebPublicDefaultValueCustomer As clDBPropertyBoolean
    Private _DMSArchiveWebPublicDefaultValueContract As clDBPropertyBoolean
    Private _DMSArchiveWebPublicDefaultValueCarer As clDBPropertyBoolean
    Private _DMSArchiveWebPublicDefaultValueProspect As clDBPropertyBoolean
#Region "Mail Reader"
    ''' <summary>
    ''' The mail reader region holds the POP3 server, user and password as well as an IMAP4 server.
    ''' </summary>
    Private _DMSPOP3Server As clDBPropertyString
    Private _DMSPOP3Username As clDBPropertyString
    Private __DMSPOP3Password As clDBPropertyString
    Private _DMSImap4Server As clDBPropertyString
#End Region
    Private _DMSPOP3ScannerMailAddresses As clDBPropertyString
    ''' <summary>
    ''' Bei Briefwahl werden Dokumente gleichen Namens nicht mehr angenommen wenn eines importiert wurde.
    ''' </summary>
    Private _DMSPreventDuplicateVotingResultDocuments As clDBPropertyBoolean
    Private _DMSBarcodeScannerMaxThreads As clDBPropertyInt
#Region "Marketing Coupon Scanner"
    Private _DMSMarketingCouponScanProcess As clDBPropertyString
    Private _DMSMarketingCouponWVState As clDBPropertyString
    Private _DMSMarketingCouponAssignTables As clDBPropertyString
#End Region
    ''' <summary>
    ''' Soll die Autormatische Zuweisung von Dokumenten im Archiv nach Identifier (Expression) ausgereichtet werden.
    ''' </summary>
    Private _DMSAutoSearchPatterns As clDBPropertyString
    Private _DMSRemindDocumentReportName As clDBPropertyString
    Private _DMSRequestDocumentReportName As clDBPropertyString

    Private _DMSSignatureTextFormat As clDBPropertyString
    ''' <summary>
    ''' Resolution, quality and version are Ints. The stationary setting on the next line is a
    ''' Boolean.
    ''' </summary>
    Private _ActiveReportsPDFExportImageResolution As clDBPropertyInt
    Private _ActiveReportsPDFExportStationaryAsBitmap As clDBPropertyBoolean
    Private _ActiveReportsPDFExportImageQuality As clDBPropertyInt
    Private _ActiveReportsPDFExportVersion As clDBPropertyInt
    Private _WordReportsPDFExportImageResolution As clDBPropertyInt
    Private _PrintTroughPdfRenderer As clDBPropertyString 'Mittels PDF-Renderer gehen und nicht direkt auf das Active Reports Layout Device drucken

    Private _ActiveReportsLayoutPrinterName As clDBPropertyString
    Private _ActiveReportsPrintPaperSizesCacheSeconds As clDBPropertyInt
    Private _MassActionPrintDelay As clDBPropertyInt
    Private _MassActionPrintThreads As clDBPropertyInt
    Private _UseWord2007AsReportEditor As clDBPropertyBoolean
    Private _ExportWordAsDocX As clDBPropertyBoolean
    Private _ForceArchiveReports As clDBPropertyBoolean
    Private _ArchiveKeepAdditionalEditableDocument As clDBPropertyBoolean 'Behalte die editierbare Version im Archiv
    Private _DesiredShippingTypeEMailReport As clDBPropertyString
    Private _ArchiveDesiredShippingTypeEmailsToo As clDBPropertyBoolean
    ''' <summary>
    ''' An Int, while the two shipping-type printer fields below are strings.
    ''' </summary>
    Private _DefaultDesiredShippingType As clDBPropertyInt
    Private _DesiredShippingTypePostalLetterPrinter As clDBPropertyString
    Private _DesiredShippingTypeInternalLettersPrinter As clDBPropertyString
    Private _EServiceUploadPrinter As clDBPropertyBoolean
    Private _MaxStationaryCacheEntries As clDBPropertyInt
    Private _CCWatermarkSettings As clDBPropertyString
    Private _OpenCCReportResult As clDBPropertyBoolean
    Private _PdfProtectionPassword As clDBPropertyString
    Private _ShowPrintPreviewWarningWhenActiveRecordChanged As clDBPropertyBoolean
    Private _PreventPrintPreviewReportRunWithoutMatchingSelectedRecord As clDBPropertyBoolean
    Private _MassActionIgnoreSendEMailErrors As clDBPropertyBoolean
    Private _MassActionCreateEMailFromReportContinueOnError As clDBPropertyBoolean
    Private _DistributionLockAction As clDBPropertyString
    Private _ContentAttachmentNotFoundProcessID As clDBPropertyString
    Private _PostBoxPublishDelay As clDBPropertyInt
    Private _EBriefProvider As clDBPropertyString
    Private _EBriefProviderAccount As clDBPropertyString
    ''' <summary>
    ''' Friend, so any code in this assembly can compare against this exact text; changing the
    ''' literal changes what every such comparison matches.
    ''' </summary>
    Friend Const cstrEncryptedPwdMarker As String = "°$:"
    Private _EBriefProviderPassword As clDBPropertyString
    Private _EBriefProviderAdditionalSettings As clDBPropertyString
    Private _EBriefMaxUploadThreads As clDBPropertyInt
    Private _EBriefNotificationEMailAddresses As clDBPropertyString
    Private _OutputProWorkerCount As clDBPropertyInt
    Private _OutputProVariableFormatDefinitions As clDBPropertyString
    Private _DTAMaxRecords As clDBPropertyInt
    Private _SEPABatchBooking As clDBPropertyBoolean
    Private _SEPAWithAddress As clDBPropertyBoolean
    Private _SEPAFileNameTemplate As clDBProperties.clDBPropertyString
    Private _SEPAPaymentFormatVersion As clDBPropertyString
    Private _DTATemplateDebit As clDBPropertyString '10.06.2015: Lastschriftsammler DTA wird um Buchungen zu Gutschriften erweitert
    Private _DTATemplateCredit As clDBPropertyString
    Private _DTATemplateCreditFondsCosts As clDBPropertyString
    Private _DTAZVFileNameTemplate As clDBPropertyString

    Private _DTAZVCostCalculationType As clDBPropertyInt

    Private _DTAZVLeadingZeroCountries As clDBPropertyString
    ''' <summary>
    ''' Bankstammdaten-basierendes zusammenfassen gleicher Tag und Betrag Zahlbuchungen zu einer Gesamtbuchung.
    ''' Betragskontrolle bei CSV-Zahlungsimporten mit der Uploadsumme. (Nur wenn 1 zu 1 Sätze in der Datei stehen).
    ''' </summary>
    Private _AggregatePayments As clDBPropertyBoolean
    ''' <summary>
    ''' Aggregierung auch unter Berücksichtigung des Vertrages, auf den das Geld geht.
    ''' </summary>
    Private _AggregatePaymentsPerContract As clDBPropertyBoolean
    ''' <summary>
    ''' Erzeuge Sammelbuchungen im Rahmen der Zahlungsbuchung, sobald ein Kontoauszug angelegt wurde der Feststeht, dass das Geld eingegangen ist.
    ''' </summary>
    Private _ExportBankStatementsOnArrival As clDBPropertyBoolean
    '16.01.2023: Neue Konfiguration Export-Settings
    Private _CSvOutputDelimiter As clDBPropertyString
    Private _CSvOutputDecimalPoint As clDBPropertyString
    Private _CSvOutputQuote As clDBPropertyString
    Private _DefaultDataTableExportFormat As clDBPropertyString
    Private _CSVLineEndings As clDBPropertyString

    Private _SensitiveInformationMarker As clDBPropertyString

    'Importe
    Private _ImportAssignForMultipleProductsAtOnce As clDBPropertyBoolean       'Importe: AllProductAssignment & Vermittler: =>Alle Produkte standardmäßig auswählbar
    Private _ImportAssignForMultipleProductsAtOnceOnly As clDBPropertyBoolean   'Importe: AllProductAssignment & Vermittler: wenn der Vermittler nur so ausgestellt die Erlaubns besitzt
    Private _ImportAssignFieldList As clDBProperties.clDBPropertyString         'Importe: AllProductAssignment & Vermittler: Adress- und Translationsfelder
    Private _ImportAssignRegexPattern As clDBPropertyString                     'Importe: AllProductAssignment & Vermittler: Regex zu meiner Vermittler Dateinamensüberprüfung. Leeren Regex übergeben, um Namenskonvention außer Kraft zu setzen.
    Private _ImportValutaAsValuta As clDBPropertyBoolean                        'Valuta sollte als erstes importiert und sofort zugewiesen werden.
    Private _ImportValutaAsDocument As clDBPropertyBoolean                      'Valuta Import wird dann so verwendet, dass nur ein Dokument angelegt wird und ansonsten kein Import laufen soll 

    Private _ImportAssignFindContractMode As clDBPropertyInt
    'Package: Imports.CommissionConfirmationImport
    Private _ImportAssignTransList As clDBPropertyBoolean
    ''' <summary>
    ''' Both fee values are Doubles, so fractional amounts and percentages such as 2.5 can be held.
    ''' </summary>
    Private _ImportAssignFeePercent As clDBPropertyDouble
    Private _ImportAssignFeeFix As clDBPropertyDouble

    Private _ImportSTAWithConsistencyCheck As clDBPropertyBoolean
    ''' <summary>
    ''' Held as an Int, not as a date type.
    ''' </summary>
    Private _ImportSTAFromDate As clDBPropertyInt

    'Mail-Reporting
    Private _SMTPSettings As clDBPropertyString
    Private _AlwaysBCCTo As clDBPropertyString
    Private _OutlookAllowedFromAddresses As clDBPropertyString

    Private _SMSMaxBulkSize As clDBPropertyInt
    ''' <summary>
    ''' Der clMailSender setzt sofern angesteuert einen TimestampMSG in die Dokumentenablage um die Aufträge einzuspoolen. Diese WVDocuemntProcess verweist auf einen MailSender, sodass automatisch alle 30s neue E-Mails aus der Spool-Queue vesucht werden zu verschicken.
    ''' </summary>
    Private _UseSpoolerToSendEMails As clDBPropertyBoolean
    Private _SpooledMailSendDelay As clDBPropertyInt
    'DefaultComboBoxLists
    Private _DefaultComboBoxLists_Default As String

    Private _DefaultComboBoxLists As clDBPropertyString
    Private _DiscardWithoutQuestion As clDBPropertyBoolean
    Private _MasterDetailDeleteWithoutQuestion As clDBPropertyBoolean
    Private _ListChangesInSaveDialog As clDBPropertyBoolean
    Private _TreeExpandWhenLessThanItems As clDBPropertyInt
    Private _TreeInitialItemCount As clDBPropertyInt
    ''' <summary>
    ''' Definiert die MÖglichen anzahl einträge des Schnellzugriffsmenüs
    ''' </summary>
    Private _MenuRecentItemsMax As clDBPropertyInt
    Private _EnableQuickSearch As clDBPropertyBoolean
    Private _OptimizeSearchQueries As clDBPropertyBoolean
    ''' <summary>
    ''' Liste der Etnreis tabllen für die Standard Schnellsuche anzeigen
    ''' </summary>
    Private _QuickFindCustomForm As clDBPropertyString
    Private _DiacriticTolerantSearching As clDBPropertyBoolean
    ''' <summary>
    ''' Zeit in Sekunden für quicksearchtimeoutfirstcall
    ''' </summary>
    Private _SearchTextBoxTimeout As clDBPropertyInt

    ''' <summary>
    ''' An Int, while the five colour fields that follow are strings.
    ''' </summary>
    Private _LiveSystemPrimaryColorUsage As clDBPropertyInt
    Private _LiveSystemPrimaryColor As clDBPropertyString
    Private _LiveSystemSuccessColor As clDBPropertyString
    Private _LiveSystemErrorColor As clDBPropertyString
    Private _LiveSystemWarningColor As clDBPropertyString
    Private _LiveSystemInfoColor As clDBPropertyString
    Private _LiveChartColors As clDBPropertyString
    Private _AdditionalDataConfiguration As clDBPropertyString
    Private _MimevelLiveAllowedDefaultLists As clDBPropertyString
    Private _SystemTitle As clDBPropertyString
    Private _CustomerName As clDBPropertyString
    Private _CustomerLogoPath As clDBPropertyString
    Private _CustomerLogoPathSmall As clDBPropertyString
    Private _ValidationErrorsPreventSave As clDBPropertyBoolean
    'Titelleiste
    Private _ShowDBName As clDBPropertyBoolean
    Private _DBAltName As clDBPropertyString
    Private _ShowFullUserName As clDBPropertyBoolean
    Private _UseDefaultReportingObligationCheck As clDBPropertyBoolean
#Region "Pfade"
    Private _UpdatePath As clDBPropertyPath
    Private _DataPath As clDBPropertyPath
    Private _ReportPath As clDBPropertyPath
    ''' <summary>
    ''' Only the temp path uses clDBPropertyPathTemp; every other path field uses clDBPropertyPath.
    ''' </summary>
    Private _TempPath As clDBPropertyPathTemp
    Private _PaymentPath As clDBPropertyPath
    Private _ReceiptsPath As clDBPropertyPath
    Private _CMSPath As clDBPropertyPath
    Private _ExportPath As clDBPropertyPath
    Private _DefaultArchiveStorage As clDBPropertyString
    Private _PaymentArchiveStorage As clDBPropertyString
    Private _ReceiptArchiveStorage As clDBPropertyString
    Private _CMSArchiveStorage As clDBPropertyString
    Private _ArchivePath As clDBPropertyPath
    Private _ArchivePathS3 As clDBPropertyPath
    ''' <summary>
    ''' The secret and the key use clDBEncryptedPropertyString rather than clDBPropertyString.
    ''' Swapping the type changes which wrapper class holds the value.
    ''' </summary>
    Private _ArchiveStorageSecret As clDBEncryptedPropertyString
    Private _ArchiveStorageEncryptionKey As clDBEncryptedPropertyString
    Private _ArchivePathElo As clDBPropertyPath
    Private _ArchiveStorageEloUsername As clDBPropertyString
    Private _ArchiveStorageEloPassword As clDBEncryptedPropertyString
    Private _ArchiveStorageEloMaskname As clDBPropertyString
    Private _ArchivePathEasy As clDBPropertyPath
    Private _ArchiveStorageEasyUsername As clDBPropertyString
    Private _ArchiveStorageEasyPassword As clDBEncryptedPropertyString
    Private _ArchiveStorageEasyStore As clDBPropertyString
    Private _InboxPath As clDBPropertyPath
    Private _IconPath As clDBPropertyPath
    ''' <summary>
    ''' Both this field and the next are plain clDBPropertyString, not one of the path wrapper types
    ''' used above.
    ''' </summary>
    Private _ScriptCompilerTempDllPath As clDBPropertyString
    Private _TemporaryFilesPath As clDBPropertyString

#End Region
    Private _CalcTerm As clDBPropertyInt
    Private _ShiftStartupCalcTerm As clDBPropertyInt
    Private _ProvisionLicFilter As clDBPropertyString
    Private _AutoCalcVAT As clDBPropertyBoolean
    Private _ProvisionWhatToDo As clDBPropertyInt
    ''' <summary>
    ''' The only clDBPropertyLiveState field, so it is not a plain boolean flag like the other
    ''' switches.
    ''' </summary>
    Private _ProvCalcRunning As clDBPropertyLiveState
    'Debug-Infos:
    Private _ProvCalcStation As clDBPropertyString
    Private _ProvCalcStart As clDBPropertyString
    Private _ProvCalcCalcTerm As clDBPropertyString
    Private _ProvTransactionDecimalPlaces As clDBPropertyInt
    Private _ProvisionDecimalPlaces As clDBPropertyInt
    Private _ProvCalcMaxThreads As clDBPropertyInt
    Private _AutoInsertProvision As clDBPropertyBoolean
    ''' <summary>
    ''' Provisionserlöse sind immer in der Währung des Accounts zu buchen
    ''' </summary>
    Private _ProvPayoutCurrencyMustMatchAccountCurrency As clDBPropertyBoolean
    ''' <summary>
    ''' Vergleich Transaktionsauswahl mit Selection.
    ''' </summary>
    Private _EnableTransactionFilterForProvPrintOut As clDBPropertyBoolean
    Private _FondsCalcMaxThreads As clDBPropertyInt
    Private _SimpleCalculationResults As clDBPropertyBoolean
#Region "Wiedervorlage"
    ''' <summary>
    ''' Zeitpunkt in Sunden(Be nach grße) - nach dem eine fällige Aufgabe rot werden soll.
    ''' </summary>
    Private _ReminderDueLeadTime As clDBPropertyDouble
    ''' <summary>
    ''' Die Maske der WV soll nach Speichern und Schließen des Edits automatisch geschlossen werden
    ''' </summary>
    Private _WiedervorlageEditAutoClose As clDBPropertyBoolean
    ''' <summary>
    ''' Einstellungen für die Farbe bei Überschreitung des Wiedervorlagedatums -Farben definieren. Kommange getret. Max. 4 Farben
    ''' </summary>
    Private _ReminderPriorityColor As clDBPropertyString
    Private _WiedervorlageErinnerungsPopUp As clDBPropertyBoolean
    Private _WiedervorlageErinnerungsPopUpTimerIntervall As clDBPropertyInt
    Private _WiedervorlageMaxDisplayPriorityList As clDBPropertyInt
    Private _WiedervorlageMaxDisplayPriorityToolbar As clDBPropertyInt
    ''' <summary>
    ''' Vorlage- und Termin Prozesse von Stammdatensätzen in die Liste mit einbinden
    ''' </summary>
    Private _WiedervorlageShowProzessesFromLinkedData As clDBPropertyBoolean
    ''' <summary>
    ''' Setzt FilterBedinungung für die wiedervorlage anhand des ProzessesID. Mittels Variablen "process_id" kann kontext abhängig die ID enstpr.gesetzt werden
    ''' </summary>
    Private _WiedervorlageSteuerungProzessFilterCondition As clDBPropertyString
#End Region
    ''' <summary>
    ''' _PWD uses clDBEncryptedPropertyString and _UID uses clDBPropertyStringProtected, which are
    ''' two different wrapper types for the login pair.
    ''' </summary>
    Private _PWD As clDBEncryptedPropertyString
    Private _UID As clDBPropertyStringProtected
    Private _SystemChar As clDBPropertyString
    ''' <summary>
    ''' The only field here whose type is not a clDBProperty wrapper or a plain String, so it cannot
    ''' be handled like the surrounding property fields.
    ''' </summary>
    Private _MasterKey As clMasterKeyEntry
    ''' <summary>
    ''' Uses the encrypted wrapper, while _MasterKey above has its own entry type; keep the two
    ''' types apart when changing either.
    ''' </summary>
    Private _MasterKeyCheck As clDBEncryptedPropertyString
    Private _ProductNamePrefix As clDBPropertyString
    Private _LicenseKey As clDBPropertyString
    Private _LicenseData As clDBPropertyString
    Private _CommandTimeOut As clDBPropertyInt
    Private _ReportQueryTimeOut As clDBPropertyInt
    Private _BingMapsKey As clDBProperties.clDBPropertyString
#Region "Google Maps"
    ''' <summary>
    ''' Key and provider together form the Google Maps region. The Bing key on the line above is
    ''' outside it.
    ''' </summary>
    Private _GoogleMapsKey As clDBProperties.clDBPropertyString
    Private _GeoCodingProvider As clDBProperties.clDBPropertyString
#End Region
    Private _MLMModus As clDBPropertyBoolean
    Private _FrontEndVersionNET As clDBPropertyString
    Private _FrontEndForceDowngrade As clDBPropertyBoolean      'Dürfen Frontenden miderer Version verbunden werden als der Server
    Private _InjectNolockIntoQueries As clDBPropertyBoolean
    Private _PatchVersion As clDBPropertyString
    Private _PatchVersionAIF As clDBPropertyString
    Private _PatchVersionDB As clDBPropertyString
    Private _PatchVersionConfigManagement As clDBPropertyString
    Private _PatchVersionPreFieldMapUpdate As clDBPropertyString
    Private _FieldmapVersionIxbeRen As clDBPropertyString
    Private _FieldmapVersionDalmeRia As clDBPropertyString
#Region "Konfiguration für Eaccounts"
    Private _DebugFlags As clDBPropertyString
    Private _KiStAMAccountConfiguration As clDBPropertyString
    Private _BbkInvVAccountConfiguration As clDBPropertyString
    Private _BbkAWSAccountConfiguration As clDBPropertyString
    Private _BbkAWZELAccountConfiguration As clDBPropertyString
    Private _BbkAUSWIAccountConfiguration As clDBPropertyString
    Private _ElsterAccountConfiguration As clDBPropertyString
    Private _BafinAccountConfiguration As clDBPropertyString

    Private _LongRunningStatementLogging As clDBPropertyInt
    Private _ReleaseRing As clDBPropertyInt
    Private _TicketSystemDeviatingUID As clDBPropertyString
    Private _UILocalizationLicenseKeys As clDBPropertyString
    Private _InstalledModules As clDBPropertyString
    Private _RevisionCtlLastSubmitCommitCode As clDBPropertyString
    Private _WebHostOverrides As clDBPropertyString

    Private _AccountExtendedPublicKey As clDBPropertyString
    Private _RescueWalletAddress As clDBPropertyString
    Private _BLZWalletFormatAdditionalCharacters As clDBPropertyString
#End Region

#Region "XmlDatabase"
    ''' <summary>
    ''' A Const, so its value is compiled into each place in this assembly that uses it. It is
    ''' separate from _mbXmlEncodeDatabaseFields below, which is a property object that can hold a
    ''' different value.
    ''' </summary>
    Friend Const cbXmlEncodeDatabaseFieldsDefaultForNewDBs As Boolean = False
    Private _mbXmlEncodeDatabaseFields As clDBPropertyBoolean
    Private _mbWebUseXmlEncodedValues As clDBPropertyBoolean
#End Region
    Private _AllowManualUpdate As clDBPropertyBoolean
    ''' <summary>
    ''' Sollte die Konfiguration in der Produktion nicht geändert werden, da die Realierung über Configuration Management abläuft
    ''' </summary>
    Private _ConfigIsReadOnlyInProduction As clDBPropertyBoolean
    ''' <summary>
    ''' Named by three characters only; its type is a Boolean.
    ''' </summary>
    Private _A2A As clDBPropertyBoolean
#Region "Finance-Pro Activeframe"
    ''' <summary>
    ''' The only field in the Finance-Pro region.
    ''' </summary>
    Private _FinanceProXPDatabase As clDBPropertyString
#End Region
    Private _MimevelLiveServerAddress As clDBProperties.clDBPropertyString
    Private _MimevelLiveSyncApiKey As clDBEncryptedPropertyString
    Private _MimevelLiveAdditionalCORSHeaders As clDBPropertyString
    Private _FrontdeskJwtSecretsEncrypted As clDBEncryptedKeyPropertyString
    Private _OpenDataJwtSecretsEncrypted As clDBEncryptedKeyPropertyString
    Private _BackofficeJwtSecretsEncrypted As clDBEncryptedKeyPropertyString
    Private _OidcServerPrivateKeyEncrypted As clDBEncryptedKeyPropertyString
    Private _LiveSessionIdleCheckInterval As clDBPropertyInt
    ''' <summary>
    ''' Timeout in min, wann eine Sitzung, die nicht akitv genutzt wird, in den Sperrzustand geraten soll.
    ''' rein betrachtend auf dem Demon ohne Seiteneffekte auf der HTML-Sitzung oder CreateToken
    ''' </summary>
    Private _LiveSessionIdleTimeout As clDBPropertyInt
    Private _AllowedPasskeyAuthenticators As clDBPropertyString
    Private _WebServerAddress As clDBPropertyString
    Private _WebServerAddressVPPortal As clDBPropertyString
    Private _WebServerAddressKDPortal As clDBPropertyString
    Private _WebServerAddressMiddleware As clDBPropertyString
    Private _AdditionalAllowedSSLCerts As clDBPropertyString
    Private _AllowedTLSVersions As clDBPropertyInt
    ''' <summary>
    ''' Gelistete IP-Adressen, für die weiterleitende Proxy Kopfdaten übernommmen werden dürfen.
    ''' </summary>
    Private _TrustedIngressProxies As clDBPropertyString

    Private _WebServerKDPortalResetPasswordRequestReport As clDBPropertyString
    Private _WebServerKDPortalResetPasswordSendReport As clDBPropertyString
    Private _WebServerVPPortalResetPasswordRequestReport As clDBPropertyString
    Private _WebServerVPPortalResetPasswordSendReport As clDBPropertyString

    Private _PasswordStrengthPolicy As clDBPropertyString
    Private _EncryptPasswords As clDBPropertyBoolean
    Private _CustomerWebLoginField As clDBProperties.clDBPropertyString
    Private _CarerWebLoginField As clDBProperties.clDBPropertyString
    Private _SendEventsToCustomerPortalInbox As clDBPropertyBoolean
    Private _SendEventsToCarerPortalInbox As clDBPropertyBoolean

    Private _WebServerSettings As clDBPropertyString
    Private _WebServerPortalEnableRights As clDBPropertyString
    Private _MimevelOnlineAPIConfiguration As clDBPropertyString
    Private _ActivationCodeExcludeChars As clDBPropertyString
    Private _ForeignInboxElementCreation As clDBPropertyBoolean
#Region "ProxyServers"
    Private _ProxyServer As clDBPropertyString
    Private _ProxyExclusions As clDBPropertyString
    Private _Socks5Proxy As clDBPropertyString
    Private _Socks5ProxyPassword As clDBEncryptedPropertyString
#End Region
    Private _SyncProcessThreads As clDBPropertyInt
    Private _MaxHttpConnectRetries As clDBPropertyInt
    Private _ExportTables As clDBPropertyString
    Private _ImportTables As clDBPropertyString
    Private _MasterTables As clDBPropertyString
    'additional tables
    Private _CommonTables As clDBPropertyString
    Private _DownloadAdditionalOwners As clDBPropertyString

    Private _UploadMaxRecords As clDBPropertyInt
    Private _UploadMaxDeletedRecords As clDBPropertyInt
    Private _UploadMaxRecordsWithDocuments As clDBPropertyInt
    Private _UploadMaxRequestSizeWithDocuments As clDBPropertyInt   'Maximale Requestsize, um ressource hogging Fehler zu vermeiden.
    Private _UploadMaxRuns As clDBPropertyInt
    Private _DownloadMaxRecords As clDBPropertyInt
    Private _DownloadMaxRuns As clDBPropertyInt
    Private _UploadMaxDocumentSize As clDBPropertyInt
    Private _ConflictSolvingStrategy As clDBPropertyString
    Private _ConflictSolvingStrategyNonLogTables As clDBPropertyString
    Private _AlwaysCompleteTable As clDBPropertyBoolean
    Private _AlwaysCheckReferences As clDBPropertyBoolean
    Private _SyncProfiles As clDBPropertyString
    Private _SyncUsername As clDBPropertyString
    Private _UseSyncPeek As clDBPropertyBoolean
    Private _SyncUploadLocalFileNotFoundBehaviour As clDBPropertyString
    Private _SyncUploadLocalCMSFileNotFoundBehaviour As clDBPropertyString
    Private _DownloadOffsetSeconds As clDBPropertyInt
    Private _DownloadMissingEventFiles As clDBPropertyBoolean
    ''' <summary>
    ''' Anforderung 1047
    ''' </summary>
    Private _ReturnChangesWithUpload As clDBPropertyBoolean
    Private _ActAsXmltransferServer As clDBPropertyBoolean

#Region "Case Management"
    Private _CaseManagementSecondSetOfEyesComplianceFields As clDBPropertyString
    Private _CaseManagementSecondSetOfEyesVerifyFields As clDBPropertyString
    Private _CaseManagementFrontdeskSecondSetOfEyesComplianceFields As clDBPropertyString
    Private _CaseManagementFrontdeskSecondSetOfEyesVerifyFields As clDBPropertyString
    Private _CaseManagementSecondSetOfEyesComplianceNewRecordNotTrackingHours As clDBPropertyInt
    Private _CaseManagementProcessID As clDBPropertyString
#End Region

    Private _NotificationSystemObserverTables As clDBPropertyString
    Private _NotificationSystemAdditionalNotificationTables As clDBPropertyString
    Private _SecondSetOfEyesSendPayments As clDBPropertyBoolean
    Private _SecondSetOfEyesBankAccounts As clDBPropertyBoolean
    Private _SecondSetOfEyesReporting As clDBPropertyBoolean
    Private _SecondSetOfEyesRiskManagement As clDBPropertyBoolean
    Private _SecondSetOfEyesTimeSeriesData As clDBPropertyBoolean
    Private _SecondSetOfEyesTokenSaleJobs As clDBPropertyBoolean
    Private _EmailSpoolerSecondSetOfEyesRequired As clDBPropertyBoolean
    Private _CounterPatternKunde As clDBPropertyString
    Private _CounterPatternMitarbeiter As clDBPropertyString
    Private _CounterPatternVertrag As clDBPropertyString
    Private _CounterPatternCase As clDBPropertyString
    Private _CounterEditable As clDBPropertyString
    Private _CounterStartT07ID As clDBPropertyInt
    Private _AdditionalAllowedIDCharacters As clDBPropertyString
    ''' <summary>
    ''' The three web counter patterns are listed in the order T50 and then T20 after T10.
    ''' </summary>
    Private _WebCounterPatternT10 As clDBPropertyString
    Private _WebCounterPatternT50 As clDBPropertyString
    Private _WebCounterPatternT20 As clDBPropertyString

End Class
End Namespace
