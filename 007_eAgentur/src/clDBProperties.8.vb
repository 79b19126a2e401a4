Partial Public Class clDBProperties

#Region "Properties"

    Public ReadOnly CounterStartPlanType As New clDBPropertyInt("CounterStartPlanType", 800000000)
    Public ReadOnly CounterStartNavType As New clDBPropertyInt("CounterStartNavType", 700000000)

    Public ReadOnly MandatorStructureDisplayFields As New clDBPropertyString("MandatorStructureDisplayFields", "H0817,H0801,H1806,H1802,H1805,H1808,B0808,H1801")

    Public ReadOnly ArchiveDeleteDocumentAfterDays As New clDBPropertyInt("ArchiveDeleteDocumentAfterDays", 3660)

    Public ReadOnly CodeManagerSuffix As New clDBPropertyString("CodeManagerSuffix", "")

    Public ReadOnly OpenOnRDPClient As New clDBPropertyBoolean("OpenOnRDPClient", False)
    Public ReadOnly RDPRedirectToClientTypes As New clDBPropertyString("RDPRedirectToClientTypes", "Outlook,Dial")

    Public ReadOnly UseNewAddresses As New clDBPropertyBoolean("UseNewAddresses", False, True)
    Public ReadOnly UseNewBankAccounts As New clDBPropertyBoolean("UseNewBankAccounts", False, True)
    Public ReadOnly UseNewBankAccountUsage As New clDBPropertyBoolean("UseNewBankAccountUsage", True)
    Public ReadOnly BankAccountDefaultCurrency As New clDBPropertyString("BankAccountDefaultCurrency", "EUR")
    Public ReadOnly UseNewCalculation As New clDBPropertyBoolean("UseNewCalculation", False, True)
    Public ReadOnly UseNewFondsCosts As New clDBPropertyBoolean("UseNewFondsCosts", True, True)
    Public ReadOnly UseNewProvBookingSystem As New clDBPropertyBoolean("UseNewProvBookingSystem", False, True)
    Public ReadOnly CustomerType As New clDBPropertyString("CustomerType", "Fondsverwaltung")

    Public InternalCode As New clDBPropertyString("InternalCode",
        "'VB.NET" & vbCrLf &
        "Option Strict On" & vbCrLf &
        "Option Explicit On" & vbCrLf &
        vbCrLf &
        "Imports eAgentur" & vbCrLf &
        "Imports System" & vbCrLf &
        "Imports System.Collections.Generic" & vbCrLf &
        "Imports Microsoft.VisualBasic" & vbCrLf &
        "Imports System.Linq" & vbCrLf &
        vbCrLf &
        "Public Class CodeBase_InternalCode " & vbCrLf &
        vbTab & "Inherits eAgentur.mdBaseScripts.BaseInternalCode" & vbCrLf &
        vbTab & vbCrLf &
        "End Class")

    Public ReadOnly DataAcquisitionScript As New clDBPropertyString("DataAcquisitionScript", "")
    Public ReadOnly NoDataCaching As New clDBPropertyBoolean("NoDataCaching", False)
    Private mstrDeDuplicateFilterFields As New clDBPropertyString("DeDuplicateFilterFields", "10,B0000,B0833,B0809,B0804,B0805" & vbCrLf & "50,B0000,B0870,B0809,B0804,B0805" & vbCrLf & "B2802,B2805,B2806,B2610,B2650,B26B0" & vbCrLf & "B0,B0870,B0809,B0804,B0805")
    Private mstrIgnoreFieldsForCloning As New clDBPropertyString(
        "IgnoreFieldsForCloning",
        "21,21401,21901,21912,21903,21904,21807,21858,21897,21859,21860,21895" & vbCrLf &
        "61,613B2,61815" & vbCrLf &
        "6I,6I69E,6I66A" & vbCrLf &
        "7C,7C002,7C003,7C005,7C801,7C802,7C817,7C820,7C67D" & vbCrLf &
        "98,98801,98802,98803,98804,98805,98806,98807,98808,98809,98810,98811,98812,98813,98814" & vbCrLf &
        "7R,7R817")

    Public ReadOnly DeDuplicateMaxRecords As New clDBPropertyInt("DeDuplicateMaxRecords", 100)

    Public ReadOnly AllowAddNewRecordWithExistingPerson As New clDBPropertyBoolean("AllowAddNewRecordWithExistingPerson", False)
    Public ReadOnly CampaignInitialRecipientChecked As New clDBPropertyBoolean("CampaignInitialRecipientChecked", True)

    Public ReadOnly FieldsToAnonymise As New clDBPropertyString("FieldsToAnonymise", "B0870,B0871,B0804,B0805,B0806,B0807,B0808,B0809,B0810,B0812,B0813,B0815,B0816,B0817,B0818,B0819,B0820,B0821,B0822,B0823,B0824,B0825,B0826,B0831,B0832,B0834,B0854,B0890,B3800,B3801,B3802,B3803,B3804,B3805,B2800,B2801,B2802,B2803,B2804,B2805,B4804,6G801,6G803,6G804,6G805,6G806,6G807,50890,Q6002,Q6004,Q6005,Q6008,Q6011,Q6013,Q6014")
    Public ReadOnly UseNewQueryDesigner As New clDBPropertyBoolean("UseNewQueryDesigner", True)
    Public ReadOnly QueryDesignerCompareItemsMaxRecord As New clDBPropertyInt("QueryDesignerCompareItemsMaxRecord", -1)
    Public ReadOnly UseCentralEvents As New clDBPropertyBoolean("UseCentralEvents", False, True)

    '---------------------------------------------------------------------------------------
    ' Procedure       : _Environment
    ' Description     : defines the current environment mode
    '---------------------------------------------------------------------------------------
    Private _Environment As New clDBPropertyString("Environment", "PRODUCTION") 'has to be PRODUCTION or PREVIEW 

    '---------------------------------------------------------------------------------------
    '' Procedure       : FieldsForTranslation
    '' Description     : Holds the field IDs which have their value translated
    ''---------------------------------------------------------------------------------------
    Private ReadOnly _FieldsForTranslation_Default As String = "06800" & vbCrLf & "08801,08802" & vbCrLf & "35001" & vbCrLf & "7C001,7C007" & vbCrLf & "7G801,7G807,7G809" & vbCrLf & "8E801,8E802" & vbCrLf & "90001,90805,90806,90808" & vbCrLf & "A0801"
    Private _FieldsForTranslation As New clDBPropertyString("FieldsForTranslation", _FieldsForTranslation_Default)

    Public ReadOnly CreatePepEventOnCheck As New clDBPropertyBoolean("CreatePepEventOnCheck", False)
    Public ReadOnly PepCheckReport As New clDBPropertyString("PepCheckReport", "")

    Public ReadOnly ColorSchemeProperty As New clDBPropertyString("ColorScheme", "")
    Private _DefaultAreaUnit As New clDBPropertyString("DefaultAreaUnit", "sqm")

    Public ReadOnly RentForecastCalcMaxThreads As New clDBPropertyInt("RentForecastCalcMaxThreads", 8)

    Public ReadOnly ExportBuchungenNegieren As New clDBPropertyBoolean("ExportBuchungenNegieren", False)
    Public ReadOnly VerbindlichkeitenAnlegerPositiv As New clDBPropertyBoolean("VerbindlichkeitenAnlegerPositiv", True)

    Public ReadOnly GOBSModus As New clDBPropertyBoolean("GOBSModus", True)
    Public ReadOnly GOBSEnforceAmountNonZero As New clDBPropertyBoolean("GOBSEnforceAmountNonZero", True)

    Public ReadOnly ShowNoOfRate As New clDBPropertyBoolean("ShowNoOfRate", False)

    Public ReadOnly AdditionalFieldsForExport As New clDBPropertyString("AdditionalFieldsForExport")

    Public ReadOnly AdditonalAllowedChangeFieldsAfterCalcRun As New clDBPropertyString("AdditonalAllowedChangeFieldsAfterCalcRun")

    Public ReadOnly SollTransSimpleMode As New clDBPropertyBoolean("SollTransSimpleMode", False, True)

    Public ReadOnly AutoSaveTimeOut As New clDBPropertyInt("AutoSaveTimeOut", 5)

    Private _StandardBookingReason As New clDBPropertyString("StandardBookingReason", "")

    Public ReadOnly ShowForeignCurrencyFields As New clDBPropertyBoolean("ShowForeignCurrencyFields", False, True)

    Public ReadOnly StoreReceiptsInDatabase As New clDBPropertyBoolean("StoreReceiptsInDatabase", False)

    Public ReadOnly ConfigurationType As New clDBPropertyString("ConfigurationType", "")
    Public ReadOnly ConfigurationHead As New clDBPropertyString("ConfigurationHead", "")
    Public ReadOnly ConfigurationRepositoryOwner As New clDBPropertyString("ConfigurationRepositoryOwner", "")
    Public ReadOnly ConfigurationExcludeFields As New clDBPropertyString("ConfigurationExcludeFields", "")

    Public ReadOnly ConfigurationCheckNewKeys As New clDBPropertyBoolean("ConfigurationCheckNewKeys", False, True)

    Public ReadOnly DMSPrintBarcode As New clDBPropertyBoolean("DMSPrintBarcode", True)
    Public ReadOnly DMSBarCodeSizeMM As New clDBPropertyInt("DMSBarCodeSizeMM", 15)
    Public ReadOnly DMSBarCodeMarginMMRight As New clDBPropertyInt("DMSBarCodeMarginMMRight", 7)
    Public ReadOnly DMSBarCodeMarginMMBottom As New clDBPropertyInt("DMSBarCodeMarginMMBottom", 7)
    Public ReadOnly DMSBarCodePrinter As New clDBPropertyString("DMSBarCodePrinter", "Drucker: DYMO*")
    Public ReadOnly DMSLabelReportName As New clDBPropertyString("DMSLabelReportName", "DMSLabel")
    Public ReadOnly DMSLabelUseMetafileSpooling As New clDBPropertyBoolean("DMSLabelUseMetafileSpooling", True)
    Public ReadOnly DMSBarcodeScannerThresholdRGB As New clDBPropertyString("DMSBarcodeScannerThresholdRGB", "")
    Public ReadOnly DMSBarcodeScannerTryReadNoOfBarCodes As New clDBPropertyInt("DMSBarcodeScannerTryReadNoOfBarCodes", 3)
    Public ReadOnly DMSBarcodeScannerEnableMultipartDocs As New clDBPropertyBoolean("DMSBarcodeScannerEnableMultipartDocs", False)
    Public ReadOnly DMSBarcodeScannerAdditionalBarcodeTypes As New clDBPropertyString("DMSBarcodeScannerAdditionalBarcodeTypes", "Qr,Code39")
    Public ReadOnly DMSBarcodeScannerSubjectForObjectTables As New clDBPropertyString("DMSBarcodeScannerSubjectForObjectTables", "Autoscan")

    Public ReadOnly DMSArchiveWebPublicDefaultValuePerson As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValuePerson", False)
    Public ReadOnly DMSArchiveWebPublicDefaultValueCustomer As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueCustomer", False)
    Public ReadOnly DMSArchiveWebPublicDefaultValueContract As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueContract", True)
    Public ReadOnly DMSArchiveWebPublicDefaultValueCarer As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueCarer", False)
    Public ReadOnly DMSArchiveWebPublicDefaultValueProspect As New clDBPropertyBoolean("DMSArchiveWebPublicDefaultValueProspect", False)

    Public ReadOnly DMSPOP3Server As New clDBPropertyString("DMSPOP3Server", "")
    Public ReadOnly DMSPOP3Username As New clDBPropertyString("DMSPOP3Username", "")
    Private _DMSPOP3Password As New clDBPropertyString("DMSPOP3Password", "")

    Public ReadOnly DMSImap4Server As New clDBPropertyString("DMSImap4Server", "")

    Public ReadOnly DMSPOP3ScannerMailAddresses As New clDBPropertyString("DMSPOP3ScannerMailAddresses", "")

    Public ReadOnly DMSPreventDuplicateVotingResultDocuments As New clDBPropertyBoolean("DMSPreventDuplicateVotingResultDocuments", True)
    Public ReadOnly DMSBarcodeScannerMaxThreads As New clDBPropertyInt("DMSBarcodeScannerMaxThreads", 8)

    Public ReadOnly DMSMarketingCouponScanProcess As New clDBPropertyString("DMSMarketingCouponScanProcess", "V00000002")
    Public ReadOnly DMSMarketingCouponWVState As New clDBPropertyString("DMSMarketingCouponWVState", "V00000004")
    Public ReadOnly DMSMarketingCouponAssignTables As New clDBPropertyString("DMSMarketingCouponAssignTables", "10,B0,13")

    Public ReadOnly DMSAutoSearchPatterns As New clDBPropertyString("DMSAutoSearchPatterns", "")
    Public ReadOnly DMSRemindDocumentReportName As New clDBPropertyString("DMSRemindDocumentReportName", "")
    Public ReadOnly DMSRequestDocumentReportName As New clDBPropertyString("DMSRequestDocumentReportName", "")
    Public ReadOnly DMSSignatureTextFormat As New clDBPropertyString("DMSSignatureTextFormat", "[SignatureText] [Signer] [TimeStamp:G] [IP]")

    Public ReadOnly ActiveReportsPDFExportImageResolution As New clDBPropertyInt("ActiveReportsPDFExportImageResolution", 0)
    Public ReadOnly ActiveReportsPDFExportStationaryAsBitmap As New clDBPropertyBoolean("ActiveReportsPDFExportStationaryAsBitmap", False)
    Public ReadOnly ActiveReportsPDFExportImageQuality As New clDBPropertyInt("ActiveReportsPDFExportImageQuality", 1)
    Public ReadOnly ActiveReportsPDFExportVersion As New clDBPropertyInt("ActiveReportsPDFExportVersion", 11)

    Public ReadOnly WordReportsPDFExportImageResolution As New clDBPropertyInt("WordReportsPDFExportImageResolution", 0)

    Public ReadOnly PrintTroughPdfRenderer As New clDBPropertyString("PrintTroughPdfRenderer", "") 'UseExportLib , CrystalPrint, CheckItnernalAdobePathes, UsePdfDoc

    Private _ActiveReportsLayoutPrinterName As New clDBPropertyString("ActiveReportsLayoutPrinterName", "<Ohne Drucker layouten>")
    Public ReadOnly ActiveReportsPrintPaperSizesCacheSeconds As New clDBPropertyInt("ActiveReportsPrintPaperSizesCacheSeconds", 60 * 60 * 10)

    Public ReadOnly MassActionPrintDelay As New clDBPropertyInt("MassActionPrintDelay", 0)
    Public ReadOnly MassActionPrintThreads As New clDBPropertyInt("MassActionPrintThreads", 4)

    Public ReadOnly UseWord2007AsReportEditor As New clDBPropertyBoolean("UseWord2007AsReportEditor", False)
    Public ReadOnly ExportWordAsDocX As New clDBPropertyBoolean("ExportWordAsDocX", True)

    Public ReadOnly ForceArchiveReports As New clDBPropertyBoolean("ForceArchiveReports", False)
    Public ReadOnly ArchiveKeepAdditionalEditableDocument As New clDBPropertyBoolean("ArchiveKeepAdditionalEditableDocument", False)

    'die Eigenschaft DesiredShippingTypeEMailReport hat ja keine Entsprechung als function bzw. Property. Das heisst das Reportverzeichnis wird nicht als 
    'Ziel gesetzt. Es wird lediglich das Attachment ersetzt. Wird hier keine Reportname gesetzt, so entspricht das neuen Report dem "Anschreiben" des Reports. 
    Public ReadOnly DesiredShippingTypeEMailReport As New clDBPropertyString("DesiredShippingTypeEMailReport", "E-Mail-Anschreiben bei Wunschversand")
    'wenn true, werden generell alle Wunschverndemails archiviert /Attachments also "noch <Datei> beigefügt" werden somit auch gesichert
    Public ReadOnly ArchiveDesiredShippingTypeEmailsToo As New clDBPropertyBoolean("ArchiveDesiredShippingTypeEmailsToo", False)
    Private _DefaultDesiredShippingType As New clDBPropertyInt("DefaultDesiredShippingType", 0)

    Private _DesiredShippingTypePostalLetterPrinter As New clDBPropertyString("DesiredShippingTypePostalLetterPrinter", "Drucker: Briefversand")

    Private _DesiredShippingTypeInternalLettersPrinter As New clDBPropertyString("DesiredShippingTypeInternalLettersPrinter", "Drucker: Standarddrucker")

    Public ReadOnly EServiceUploadPrinter As New clDBPropertyBoolean("EServiceUploadPrinter", True, False)

    Public ReadOnly MaxStationaryCacheEntries As New clDBPropertyInt("MaxStationaryCacheEntries", 5)

    ''' <summary>
    ''' In this case the position/font can be specified via this string.
    ''' Example: Position:(210,296);Angle:30;Alignment:Centered;Color:#ff0000;Font:Arial Bold,14;Text:"KOPIE"
    ''' </summary>
    Public ReadOnly CCWatermarkSettings As New clDBPropertyString("CCWatermarkSettings", "Position:(13,148);Angle:90;Alignment:Centered;Color:#ff0000;Font:Arial Bold,14;Text:""KOPIE""")

    Public ReadOnly OpenCCReportResult As New clDBPropertyBoolean("OpenCCReportResult", True)
    Public ReadOnly PdfProtectionPassword As New clDBPropertyString("PdfProtectionPassword", GenerateRandomPassword(8, 3, 1, 0, Nothing))

    Public ReadOnly ShowPrintPreviewWarningWhenActiveRecordChanged As New clDBPropertyBoolean("ShowPrintPreviewWarningWhenActiveRecordChanged", True)
    Public ReadOnly PreventPrintPreviewReportRunWithoutMatchingSelectedRecord As New clDBPropertyBoolean("PreventPrintPreviewReportRunWithoutMatchingSelectedRecord", False)

    ''' <summary>
    ''' Gibt an ob Fehler beim mailversand in einer Massenaktion ignoriert werden
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly MassActionIgnoreSendEMailErrors As New clDBPropertyBoolean("MassActionIgnoreSendEMailErrors", False)

    ''' <summary>
    ''' die neue Eigenschaft legt fest, ob bei einem Fehler beim Mailversand fortgesetzt werden soll
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly MassActionCreateEMailFromReportContinueOnError As New clDBPropertyBoolean("MassActionIgnoreSendEMailErrors", False)

    'das neue clDBPropertyString legt fest, was beim Distributionlock passieren soll (Fehlermeldung, Lock Uebergehen)
    Private _DistributionLockAction As New clDBPropertyString("DistributionLockAction", "Error")

    Public ReadOnly ContentAttachmentNotFoundProcessID As New clDBPropertyString("ContentAttachmentNotFoundProcessID", "")

    Public ReadOnly PostBoxPublishDelay As New clDBPropertyInt("PostBoxPublishDelay", 60 * 60) 'Delay in sekunden

    Private _EBriefProvider As New clDBPropertyString("EBriefProvider", "") 'combox PON GDS
    Private _EBriefProviderAccount As New clDBPropertyString("EBriefProviderAccount", "") 'kundenname 
    Private _EBriefProviderPassword As New clDBPropertyString("EBriefProviderPassword", "") 'kundenpasswort
    Public ReadOnly EBriefProviderAdditionalSettings As New clDBPropertyString("EBriefProviderAdditionalSettings", "") 'Key=Value;Key=Value;
    Public ReadOnly EBriefMaxUploadThreads As New clDBPropertyInt("EBriefMaxUploadThreads", 3)
    Public ReadOnly EBriefNotificationEMailAddresses As New clDBPropertyString("EBriefNotificationEMailAddresses", "")

    Public ReadOnly OutputProWorkerCount As New clDBPropertyInt("OutputProWorkerCount", 6)
    Public ReadOnly OutputProVariableFormatDefinitions As New clDBPropertyString("OutputProVariableFormatDefinitions", "")

    Public ReadOnly DTAMaxRecords As New clDBPropertyInt("DTAMaxRecords", 999)

    Public ReadOnly SEPABatchBooking As New clDBPropertyBoolean("SEPABatchBooking", True)
    Public ReadOnly SEPAWithAddress As New clDBPropertyBoolean("SEPAWithAddress", False)

    Public ReadOnly SEPAFileNameTemplate As New clDBPropertyString("SEPAFileNameTemplate", "")

    Private _SEPAPaymentFormatVersion As New clDBPropertyString("SEPAPaymentFormatVersion", "PAIN_2009")

    Public ReadOnly DTATemplateDebit As New clDBPropertyString("DTATemplateDebit", "[19805] Vertr. [20000]|[65008]")
    Public ReadOnly DTATemplateCredit As New clDBPropertyString("DTATemplateCredit", "[19805] [60003]|Vertr. [20000]|Fonds: [20999]")
    Public ReadOnly DTATemplateCreditFondsCosts As New clDBPropertyString("DTATemplateCreditFondsCosts", "Beleg [60808] [60003] für Fonds: [60999]")

    Public ReadOnly DTAZVFileNameTemplate As New clDBPropertyString("DTAZVFileNameTemplate", "")
    Public ReadOnly DTAZVCostCalculationType As New clDBPropertyInt("DTAZVCostCalculationType", 0)

    Public ReadOnly DTAZVLeadingZeroCountries As New clDBPropertyString("DTAZVLeadingZeroCountries", "") 'csv

    Public ReadOnly AggregatePayments As New clDBPropertyBoolean("AggregatePayments", True)
    Public ReadOnly AggregatePaymentsPerContract As New clDBPropertyBoolean("AggregatePaymentsPerContract", False)

    Public ReadOnly ExportBankStatementsOnArrival As New clDBPropertyBoolean("ExportBankStatementsOnArrival", False)

    Public ReadOnly CSvOutputDelimiter As New clDBPropertyString("CSvOutputDelimiter", ";")
    Public ReadOnly CSvOutputDecimalPoint As New clDBPropertyString("CSvOutputDecimalPoint", ",")
    Public ReadOnly CSvOutputQuote As New clDBPropertyString("CSvOutputQuote", """")
    Private _DefaultDataTableExportFormat As New clDBPropertyString("DefaultDataTableExportFormat", "CSV")
    Private _CSVLineEndings As New clDBPropertyString("CSVLineEndings", "CRLF")
    Public ReadOnly SensitiveInformationMarker As New clDBPropertyString("SensitiveInformationMarker", "VERTRAULICH/STRENG VERTRAULICH")
    Public ReadOnly ImportAssignForMultipleProductsAtOnce As New clDBPropertyBoolean("ImportAssignForMultipleProductsAtOnce", False)
    Public ReadOnly ImportAssignForMultipleProductsAtOnceOnly As New clDBPropertyBoolean("ImportAssignForMultipleProductsAtOnceOnly", False)
    Public ReadOnly ImportAssignFieldList As New clDBPropertyString("ImportAssignFieldList", "20000,20930,20650,20003")
    Public ReadOnly ImportAssignRegexPattern As New clDBPropertyString("ImportAssignRegexPattern", "[^ABCDEFGHIKLMNOPQRSTUVWXYZÜÄÖß0123456789]")
    Public ReadOnly ImportValutaAsValuta As New clDBPropertyBoolean("ImportValutaAsValuta", False)
    Public ReadOnly ImportValutaAsDocument As New clDBPropertyBoolean("ImportValutaAsDocument", False)
    Public ReadOnly ImportAssignFindContractMode As New clDBPropertyInt("ImportAssignFindContractMode", 2)
    Public ReadOnly ImportAssignTransList As New clDBPropertyBoolean("ImportAssignTransList", False)
    Public ReadOnly ImportAssignFeePercent As New clDBPropertyDouble("ImportAssignFeePercent", 1.5)
    Public ReadOnly ImportAssignFeeFix As New clDBPropertyDouble("ImportAssignFeeFix", 30)
    Public ReadOnly ImportSTAWithConsistencyCheck As New clDBPropertyBoolean("ImportSTAWithConsistencyCheck", True)
    Public ReadOnly ImportSTAFromDate As New clDBPropertyInt("ImportSTAFromDate", 20150101)

    Public ReadOnly SMTPSettings As New clDBPropertyString("SMTPSettings", "") '<server>;<user>;<pwd>;<sender>
    Public ReadOnly AlwaysBCCTo As New clDBPropertyString("AlwaysBCCTo", "")
    Public ReadOnly OutlookAllowedFromAddresses As New clDBPropertyString("OutlookAllowedFromAddresses", "")
    Public ReadOnly SMSMaxBulkSize As New clDBPropertyInt("SMSMaxBulkSize", 10)

    Public ReadOnly UseSpoolerToSendEMails As New clDBPropertyBoolean("UseSpoolerToSendEMails", False)
    Public ReadOnly SpooledMailSendDelay As New clDBPropertyInt("SpooledMailSendDelay", 3600)


    Private ReadOnly _DefaultComboBoxLists_Default As String = "02000,02000,02800,02803,02807" & vbCrLf &
"08000,08000,08801" & vbCrLf &
"10000,10000,10930" & vbCrLf &
"12000,12800,12000" & vbCrLf &
"13000,13000,13930" & vbCrLf &
"18000,18800,18000" & vbCrLf &
"20000,20000,20629,20999,20930" & vbCrLf &
"21000,21000,21001" & vbCrLf &
"22000,22000" & vbCrLf &
"23000,23000" & vbCrLf &
"26000,26000" & vbCrLf &
"29000,29000,29999,29800" & vbCrLf &
"2A000,2A000,2A000" & vbCrLf &
"33000" & vbCrLf &
"35000,35001,35000" & vbCrLf &
"50000,50000,50930" & vbCrLf &
"52000,52000,52800" & vbCrLf &
"54000,54000,54800" & vbCrLf &
"56000,56800" & vbCrLf &
"58000,58800,58000" & vbCrLf &
"59000" & vbCrLf &
"61000,61000,61001" & vbCrLf &
"62000" & vbCrLf &
"64000,64000,64800" & vbCrLf &
"66000,66001,66002" & vbCrLf &
"67000,67001" & vbCrLf &
"6B000,6B000,6B800" & vbCrLf &
"6C000,6C000,6C800" & vbCrLf &
"6F000,6F000,6F800" & vbCrLf &
"6U000,6U000,6U800" & vbCrLf &
"74000" & vbCrLf &
"75000" & vbCrLf &
"76000" & vbCrLf &
"7C000,7C000,7C001" & vbCrLf &
"7K000,7K800,7K804,7K806" & vbCrLf &
"7L000,7L800,7L801,7L802" & vbCrLf &
"7R000,7R800,7R930" & vbCrLf &
"80000,80000,80999,80930" & vbCrLf &
"8C000,8C000,8C800" & vbCrLf &
"90000,90001" & vbCrLf &
"97000,97000,97001" & vbCrLf &
"98000,98000,98800,98801" & vbCrLf &
"9K000,9K801" & vbCrLf &
"9R000,9R800,9K802" & vbCrLf &
"A0000,A0000,A0800" & vbCrLf &
"A1000,A1000,A1801" & vbCrLf &
"B0000,B0805,B0804,B0870,B0502" & vbCrLf &
"B2000,B2930" & vbCrLf &
"H0000,H0000,H0801" & vbCrLf &
"I0000,I0000,I0800" & vbCrLf &
"I2000,I2000,I2800" & vbCrLf &
"J1000,J1000,J1813" & vbCrLf &
"L0000,L0800" & vbCrLf &
"P0000,P0800" & vbCrLf &
"P1000,P1800" & vbCrLf &
"P3000,P3800" & vbCrLf &
"Q3000,Q3800,Q3815,Q362A" & vbCrLf &
"R0000,R0800" & vbCrLf &
"R2000,R2800" & vbCrLf &
"R3000,R3800" & vbCrLf &
"R4000,R4800" & vbCrLf &
"R5000" & vbCrLf &
"R6000,R6800" & vbCrLf &
"S0000,S0800" & vbCrLf &
"S1000,S1800" & vbCrLf &
"S3000,S3800"

    Private _DefaultComboBoxLists As New clDBPropertyString("DefaultComboBoxLists", _DefaultComboBoxLists_Default)

    Public ReadOnly DiscardWithoutQuestion As New clDBPropertyBoolean("DiscardWithoutQuestion", False)
    Public ReadOnly MasterDetailDeleteWithoutQuestion As New clDBPropertyBoolean("MasterDetailDeleteWithoutQuestion", True)
    Public ReadOnly ListChangesInSaveDialog As New clDBPropertyBoolean("ListChangesInSaveDialog", False)

    Public ReadOnly TreeExpandWhenLessThanItems As New clDBPropertyInt("TreeExpandWhenLessThanItems", 100)
    Public ReadOnly TreeInitialItemCount As New clDBPropertyInt("TreeInitialItemCount", 100)
    Public ReadOnly MenuRecentItemsMax As New clDBPropertyInt("MenuRecentItemsMax", 20)

    Public ReadOnly EnableQuickSearch As New clDBPropertyBoolean("EnableQuickSearch", True)
    Public ReadOnly OptimizeSearchQueries As New clDBPropertyBoolean("OptimizeSearchQueries", False)

    Public ReadOnly QuickFindCustomForm As New clDBPropertyString("QuickFindCustomForm", "")
    Public ReadOnly DiacriticTolerantSearching As New clDBPropertyBoolean("DiacriticTolerantSearching", False)
    Public ReadOnly SearchTextBoxTimeout As New clDBPropertyInt("SearchTextBoxTimeout", 500)

    Private _LiveSystemPrimaryColorUsage As New clDBPropertyInt("LiveSystemPrimaryColorUsage", 3)
    Public ReadOnly LiveSystemPrimaryColor As New clDBPropertyString("LiveSystemPrimaryColor", "#004E81")
    Public ReadOnly LiveSystemSuccessColor As New clDBPropertyString("LiveSystemSuccessColor", "")
    Public ReadOnly LiveSystemErrorColor As New clDBPropertyString("LiveSystemErrorColor", "")
    Public ReadOnly LiveSystemWarningColor As New clDBPropertyString("LiveSystemWarningColor", "")
    Public ReadOnly LiveSystemInfoColor As New clDBPropertyString("LiveSystemInfoColor", "")
    Public ReadOnly LiveChartColors As New clDBPropertyString("LiveChartColors", "")

    Public ReadOnly AdditionalDataConfiguration As New clDBPropertyString("AdditionalDataConfiguration", "")
    Public ReadOnly MimevelLiveAllowedDefaultLists As New clDBPropertyString("MimevelLiveAllowedDefaultLists", "lookup,Locale;form.widget")

    Public ReadOnly SystemTitle As New clDBPropertyString("SystemTitle", "ContosoLive")
    Public ReadOnly CustomerName As New clDBPropertyString("CustomerName", "ContosoLive")
    Public ReadOnly CustomerLogoPath As New clDBPropertyString("CustomerLogoPath", "config\logo.png")
    Public ReadOnly CustomerLogoPathSmall As New clDBPropertyString("CustomerLogoPathSmall", "config\logo.png")

    ''' <summary>
    '''  Gibt er ob gespeichert würde, wenn ValidationsFehler existserne
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly ValidationErrorsPreventSave As New clDBPropertyBoolean("ValidationErrorsPreventSave", False)

    Public ReadOnly ShowDBName As New clDBPropertyBoolean("ShowDBName", True)
    Public ReadOnly DBAltName As New clDBPropertyString("DBAltName", "")
    Public ReadOnly ShowFullUserName As New clDBPropertyBoolean("ShowFullUserName", False)

    Public ReadOnly UseDefaultReportingObligationCheck As New clDBPropertyBoolean("UseDefaultReportingObligationCheck", True)

    Public ReadOnly UpdatePath As New clDBPropertyPath("UpdatePath", "")
    Public ReadOnly DataPath As New clDBPropertyPath("DataPath", "")
    Public ReadOnly ReportPath As New clDBPropertyPath("ReportPath", "%DataPath%Reports\")
    Public ReadOnly TempPath As New clDBPropertyPathTemp("TempPath")
    ''' <summary>
    ''' if the path was not configured, return the value of [DataPath]\Bank
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly PaymentPath As New clDBPropertyPath("PaymentPath", "%DataPath%Bank\")

    ''' <summary>
    ''' if the path was not configured, return the value of [DataPath]\Belege
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly ReceiptsPath As New clDBPropertyPath("ReceiptsPath", "%DataPath%Belege\")
    ''' <summary>
    ''' if the path was not configured, return the value of [DataPath]\CMS
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly CMSPath As New clDBPropertyPath("CMSPath", "%DataPath%CMS\")

    Public ReadOnly ExportPath As New clDBPropertyPath("ExportPath", "%DataPath%Export\")

    Public ReadOnly DefaultArchiveStorage As New clDBPropertyString("DefaultArchiveStorage", "Filesystem")
    Public ReadOnly PaymentArchiveStorage As New clDBPropertyString("PaymentArchiveStorage", "Filesystem")
    Public ReadOnly ReceiptArchiveStorage As New clDBPropertyString("DefaultArchiveStorage", "ReceiptArchiveStorage")
    Public ReadOnly CMSArchiveStorage As New clDBPropertyString("CMSArchiveStorage", "Filesystem")

    Public ReadOnly ArchivePath As New clDBPropertyPath("ArchivePath", "%DataPath%Archive\")
    Public ReadOnly ArchivePathS3 As New clDBPropertyPath("ArchivePathS3", "")
    Public ReadOnly ArchiveStorageSecret As New clDBEncryptedPropertyString("ArchiveStorageSecret", "")
    Public ReadOnly ArchiveStorageEncryptionKey As New clDBEncryptedPropertyString("ArchiveStorageEncryptionKey", "")

    Public ReadOnly ArchivePathElo As New clDBPropertyPath("ArchivePathElo", "")
    Public ReadOnly ArchiveStorageEloUsername As New clDBPropertyString("ArchiveStorageEloUsername", "")
    Public ReadOnly ArchiveStorageEloPassword As New clDBEncryptedPropertyString("ArchiveStorageEloPassword", "")
    Public ReadOnly ArchiveStorageEloMaskname As New clDBPropertyString("ArchiveStorageEloMaskname", "Contoso")

    Public ReadOnly ArchivePathEasy As New clDBPropertyPath("ArchivePathEasy", "")
    Public ReadOnly ArchiveStorageEasyUsername As New clDBPropertyString("ArchiveStorageEasyUsername", "")
    Public ReadOnly ArchiveStorageEasyPassword As New clDBEncryptedPropertyString("ArchiveStorageEasyPassword", "")
    Public ReadOnly ArchiveStorageEasyStore As New clDBPropertyString("ArchiveStorageEasyStore", "")

    Public ReadOnly InboxPath As New clDBPropertyPath("InboxPath", "%ArchivePath%\Inbox\")

    Public ReadOnly IconPath As New clDBPropertyPath("IconPath", "")

    Public ReadOnly ScriptCompilerTempDllPath As New clDBPropertyString("ScriptCompilerTempDllPath", "%LOCALAPPDATA%\Contoso")
    Public ReadOnly TemporaryFilesPath As New clDBPropertyString("TemporaryFilesPath", "%TEMP%")

    Public ReadOnly CalcTerm As New clDBPropertyInt("CalcTerm", 4)
    Public ReadOnly ShiftStartupCalcTerm As New clDBPropertyInt("ShiftStartupCalcTerm", 0)
    Public ReadOnly ProvisionLicFilter As New clDBPropertyString("ProvisionLicFilter", "34800,>0") 'T48.H4800 > 0

    Public ReadOnly AutoCalcVAT As New clDBPropertyBoolean("AutoCalcVAT", False, True)
    Public ReadOnly ProvisionWhatToDo As New clDBPropertyInt("ProvisionWhatToDo", 0)

    Public ReadOnly ProvCalcRunning As New clDBPropertyLiveState("ProvCalcRunning", 0)
    Public ReadOnly ProvCalcStation As New clDBPropertyString("ProvCalcStation", "")
    Public ReadOnly ProvCalcStart As New clDBPropertyString("ProvCalcStart", Nothing)
    Public ReadOnly ProvCalcCalcTerm As New clDBPropertyString("ProvCalcCalcTerm", Nothing)

    Public ReadOnly ProvTransactionDecimalPlaces As New clDBPropertyInt("ProvTransactionDecimalPlaces", 2)
    Public ReadOnly ProvisionDecimalPlaces As New clDBPropertyInt("ProvisionDecimalPlaces", 2)

    Public ReadOnly ProvCalcMaxThreads As New clDBPropertyInt("ProvCalcMaxThreads", 8)

    Public ReadOnly AutoInsertProvision As New clDBPropertyBoolean("AutoInsertProvision", True)
    Public ReadOnly ProvPayoutCurrencyMustMatchAccountCurrency As New clDBPropertyBoolean("ProvPayoutCurrencyMustMatchAccountCurrency", False)
    Public ReadOnly EnableTransactionFilterForProvPrintOut As New clDBPropertyBoolean("EnableTransactionFilterForProvPrintOut", False)

    Public ReadOnly FondsCalcMaxThreads As New clDBPropertyInt("FondsCalcMaxThreads", 4)

    ''' <summary>
    ''' Erzeugt einfache Providers für eine einfache Ansicht der Ergebnisse.
    ''' Damit soll ermöglicht werden, die Ergebnisse auch für Kunden besser auszuwerten.
    ''' </summary>
    Public ReadOnly SimpleCalculationResults As New clDBPropertyBoolean("SimpleCalculationResults", False)

    Public ReadOnly ReminderDueLeadTime As New clDBPropertyDouble("ReminderDueLeadTime", 2)
    Public ReadOnly WiedervorlageEditAutoClose As New clDBPropertyBoolean("WiedervorlageEditAutoClose", True)
    Private _ReminderPriorityColor As New clDBPropertyString("ReminderPriorityColor", "")

    Public ReadOnly WiedervorlageErinnerungsPopUp As New clDBPropertyBoolean("WiedervorlageErinnerungsPopUp", False)         'b
    Public ReadOnly WiedervorlageErinnerungsPopUpTimerIntervall As New clDBPropertyInt("WiedervorlageErinnerungsPopUpTimerIntervall", 5)     'i
    Public ReadOnly WiedervorlageMaxDisplayPriorityList As New clDBPropertyInt("WiedervorlageMaxDisplayPriorityList", 9)     'i
    Public ReadOnly WiedervorlageMaxDisplayPriorityToolbar As New clDBPropertyInt("WiedervorlageMaxDisplayPriorityToolbar", 9)     'i
    Public ReadOnly WiedervorlageShowProzessesFromLinkedData As New clDBPropertyBoolean("WiedervorlageShowProzessesFromLinkedData", True)         'b
    Public ReadOnly WiedervorlageSteuerungProzessFilterCondition As New clDBPropertyString("WiedervorlageSteuerungProzessFilterCondition", "")

    Public ReadOnly PWD As New clDBEncryptedPropertyString("PWD", "test")
    Public ReadOnly UID As New clDBPropertyStringProtected("UID", "test")

    Private _SystemChar As New clDBPropertyString("SystemChar", "A")

    Public ReadOnly MasterKey As New clMasterKeyEntry("MasterKey")
    Public ReadOnly MasterKeyCheck As New clDBEncryptedPropertyString("MasterKeyCheck", "")

    Public ReadOnly ProductNamePrefix As New clDBPropertyString("ProductNamePrefix", "")
    Public ReadOnly LicenseKey As New clDBPropertyString("LicenseKey", "")
    Public ReadOnly LicenseData As New clDBPropertyString("LicenseData", "")
    Public ReadOnly CommandTimeOut As New clDBPropertyInt("CommandTimeOut", 10)
    Public ReadOnly ReportQueryTimeOut As New clDBPropertyInt("ReportQueryTimeOut", 10 * 60)

    Public ReadOnly BingMapsKey As New clDBPropertyString("BingMapsKey", "<BING_MAPS_KEY>")
    Public ReadOnly GoogleMapsKey As New clDBPropertyString("GoogleMapsKey", "<GOOGLE_MAPS_KEY>")
    Public ReadOnly GeoCodingProvider As New clDBPropertyString("GeoCodingProvider", "Graphhopper")

    Public ReadOnly MLMModus As New clDBPropertyBoolean("MLMModus", False)

    ' <Setting-Version-Tag>

    ' <auto-generated version identifier="clDBProperties.InstalledVersionConstants">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    Public ReadOnly FrontEndVersionNET As New clDBPropertyString(VersionSettingName)
    Public ReadOnly FrontEndForceDowngrade As New clDBPropertyBoolean(VersionSettingName & "_Downgrade", False)

    ' </Setting-Version-Tag>

    ' <auto-generated version identifier="clDBProperties.PatchVersion">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    ' </PatchVersion-Tag>

    ' <auto-generated version identifier="clDBProperties.FieldmapVersion">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    ' </FieldmapVersion-Tag>

    Public ReadOnly InjectNolockIntoQueries As New clDBPropertyBoolean("InjectNolockIntoQueries", True)

    Public ReadOnly PatchVersion As New clDBPropertyString("PatchVersion", "")
    Public ReadOnly PatchVersionAIF As New clDBPropertyString("PatchVersionAIF", "")
    Public ReadOnly PatchVersionDB As New clDBPropertyString("PatchVersionDB", "")

    Public ReadOnly PatchVersionConfigManagement As New clDBPropertyString("PatchVersionConfigManagement", "")
    Public ReadOnly PatchVersionPreFieldMapUpdate As New clDBPropertyString("PatchVersionPreFieldMapUpdate", "")

    Public ReadOnly FieldmapVersionIxbeRen As New clDBPropertyString("FieldmapVersionIxbeRen", "")
    Public ReadOnly FieldmapVersionDalmeRia As New clDBPropertyString("FieldmapVersionDalmeRia", "")

    Public ReadOnly DebugFlags As New clDBPropertyString("DebugFlags", "")

    Public ReadOnly KiStAMAccountConfiguration As New clDBPropertyString("KiStAMAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Public ReadOnly BbkInvVAccountConfiguration As New clDBPropertyString("BbkInvVAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Public ReadOnly BbkAWSAccountConfiguration As New clDBPropertyString("BbkAWSAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Public ReadOnly BbkAWZELAccountConfiguration As New clDBPropertyString("BbkAWZELAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Public ReadOnly BbkAUSWIAccountConfiguration As New clDBPropertyString("BbkAUSWIAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Public ReadOnly ElsterAccountConfiguration As New clDBPropertyString("ElsterAccountConfiguration", "") '<user>;<pwd>;<SecretKey>
    Public ReadOnly BafinAccountConfiguration As New clDBPropertyString("BafinAccountConfiguration", "") '<user>;<pwd>;<SecretKey>

    Public ReadOnly LongRunningStatementLogging As New clDBPropertyInt("LongRunningStatementLogging", 9000) '+ Variable, Flag bei welchen lang laufende Statements wir das user Feedback geloggt wird.

    Public ReadOnly ReleaseRing As New clDBPropertyInt("ReleaseRing", 10)

    ' <auto-generated version identifier="clDBProperties.TicketSystemDeviatingUID">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    Public ReadOnly TicketSystemDeviatingUID As New clDBPropertyString("TicketSystemDeviatingUID", "")

    ' </TicketSystemDeviatingUID-Tag>

    Public ReadOnly UILocalizationLicenseKeys As New clDBPropertyString("UILocalizationLicenseKeys", "")
    Public ReadOnly InstalledModules As New clDBPropertyString("InstalledModules", "")

    ' <auto-generated version identifier="clDBProperties.RevisionCtlLastSubmitCommitCode">
    ' Generated version settings. Manual changes in this region will be overwritten. 
    ' </auto-generated>

    Public ReadOnly RevisionCtlLastSubmitCommitCode As New clDBPropertyString("RevisionCtlLastSubmitCommitCode", "")

    ' </RevisionCtlLastSubmitCommitCode-Tag>

    Private _WebHostOverrides As New clDBPropertyString("WebHostOverrides", "webstack.contoso.example=127.0.0.1")

    Public ReadOnly AccountExtendedPublicKey As New clDBPropertyString("AccountExtendedPublicKey", "")
    Public ReadOnly RescueWalletAddress As New clDBPropertyString("RescueWalletAddress", "")

    Public ReadOnly BLZWalletFormatAdditionalCharacters As New clDBPropertyString("BLZWalletFormatAdditionalCharacters", "")

    Private mbXmlEncodeDatabaseFields As New clDBPropertyBoolean("XmlEncodeDatabaseFields", True, False)
    Private mbWebUseXmlEncodedValues As New clDBPropertyBoolean("WebUseXmlEncodedValues", True, True)

    Public ReadOnly AllowManualUpdate As New clDBPropertyBoolean("AllowManualUpdate", False)

    Public ReadOnly ConfigIsReadOnlyInProduction As New clDBPropertyBoolean("ConfigIsReadOnlyInProduction", False, True)
    Public ReadOnly A2A As New clDBPropertyBoolean("A2A", False)
    Public ReadOnly FinanceProXPDatabase As New clDBPropertyString("FinanceProXPDatabase", "")

#Region "Live"

    Public ReadOnly MimevelLiveServerAddress As New clDBPropertyString("MimevelLiveServerAddress", "")
    Public ReadOnly MimevelLiveSyncApiKey As New clDBEncryptedPropertyString("MimevelLiveSyncApiKey", "")
    Private _MimevelLiveAdditionalCORSHeaders As New clDBPropertyString("MimevelLiveAdditionalCORSHeaders", "")

    'Live Settings
    Public ReadOnly FrontdeskJwtSecretsEncrypted As New clDBEncryptedKeyPropertyString("FrontdeskJwtSecrets", "")
    Public ReadOnly OpenDataJwtSecretsEncrypted As New clDBEncryptedKeyPropertyString("OpenDataJwtSecrets", "")
    Public ReadOnly BackofficeJwtSecretsEncrypted As New clDBEncryptedKeyPropertyString("BackofficeJwtSecrets", "")
    Public ReadOnly OidcServerPrivateKeyEncrypted As New clDBEncryptedKeyPropertyString("OidcServerPrivateKey", "")

    Public ReadOnly LiveSessionIdleCheckInterval As New clDBPropertyInt("LiveSessionIdleCheckInterval", 5)
    Public ReadOnly LiveSessionIdleTimeout As New clDBPropertyInt("LiveSessionIdleTimeout", 60)

    Public ReadOnly AllowedPasskeyAuthenticators As New clDBPropertyString("AllowedPasskeyAuthenticators", "")

    Public ReadOnly WebServerAddress As New clDBPropertyString("WebServerAddress", "") 'WebServer Basis Addresse. Wird aktuell für Erstellung von Einladungen für Websignaturen benötigt
    Public ReadOnly WebServerAddressVPPortal As New clDBPropertyString("WebServerAddressVPPortal", "")
    Public ReadOnly WebServerAddressKDPortal As New clDBPropertyString("WebServerAddressKDPortal", "")
    Public ReadOnly WebServerAddressMiddleware As New clDBPropertyString("WebServerAddressMiddleware", "")

    Public ReadOnly AdditionalAllowedSSLCerts As New clDBPropertyString("AdditionalAllowedSSLCerts", "")

    Public ReadOnly AllowedTLSVersions As New clDBPropertyInt("AllowedTLSVersions", 0)

    Public ReadOnly TrustedIngressProxies As New clDBPropertyString("TrustedIngressProxies", "")

    Public ReadOnly WebServerKDPortalResetPasswordRequestReport As New clDBPropertyString("WebServerKDPortalResetPasswordRequestReport", "")
    Public ReadOnly WebServerKDPortalResetPasswordSendReport As New clDBPropertyString("WebServerKDPortalResetPasswordSendReport", "")

    Public ReadOnly WebServerVPPortalResetPasswordRequestReport As New clDBPropertyString("WebServerVPPortalResetPasswordRequestReport", "")
    Public ReadOnly WebServerVPPortalResetPasswordSendReport As New clDBPropertyString("WebServerVPPortalResetPasswordSendReport", "")

    Public ReadOnly PasswordStrengthPolicy As New clDBPropertyString("PasswordStrengthPolicy", "simple")
    Public ReadOnly EncryptPasswords As New clDBPropertyBoolean("EncryptPasswords", True)

    Public ReadOnly CustomerWebLoginField As New clDBPropertyString("CustomerWebLoginField", "")
    Public ReadOnly CarerWebLoginField As New clDBPropertyString("CarerWebLoginField", "")

    Public ReadOnly SendEventsToCustomerPortalInbox As New clDBPropertyBoolean("SendEventsToCustomerPortalInbox", False, False)
    Public ReadOnly SendEventsToCarerPortalInbox As New clDBPropertyBoolean("SendEventsToCarerPortalInbox", False, False)

    Public ReadOnly WebServerSettings As New clDBPropertyString("WebServerSettings", "")

    Private _WebServerPortalEnableRights As New clDBPropertyString("WebServerPortalEnableRights", "")

    Public ReadOnly MimevelOnlineAPIConfiguration As New clDBPropertyString("MimevelOnlineAPIConfiguration", "")

    Public ReadOnly ActivationCodeExcludeChars As New clDBPropertyString("ActivationCodeExcludeChars", "liI1O0")

    Public ReadOnly ForeignInboxElementCreation As New clDBPropertyBoolean("ForeignInboxElementCreation", False)

#End Region 'Live

#Region "Proxy"
    Public ReadOnly ProxyServer As New clDBPropertyString("ProxyServer", "")
    Private _ProxyExclusions As New clDBPropertyString("ProxyExclusions", "")
    Public ReadOnly Socks5Proxy As New clDBPropertyString("Socks5Proxy", "")
    Public ReadOnly Socks5ProxyPassword As New clDBEncryptedPropertyString("Socks5ProxyPassword", "")
#End Region 'Proxy

#Region "Sync"

    Public ReadOnly SyncProcessThreads As New clDBPropertyInt("SyncProcessThreads", 5)

    Public ReadOnly MaxHttpConnectRetries As New clDBPropertyInt("MaxHttpConnectRetries", 5)

    Public ReadOnly ExportTables As New clDBPropertyString("ExportTables", "10, 18, 20, 22, 23, 29, 30, 31, 33, 35, 36, 44, 45, 50, 54, 7N, 7P, 91, 93, 9H, B0, C7")
    Public ReadOnly ImportTables As New clDBPropertyString("ImportTables", "-")
    Public ReadOnly MasterTables As New clDBPropertyString("MasterTables", "18, 12, 21, 24, 26, 2A, 38, 46, 52, 56, 57, 58, 60, 61, 64, 66, 67, 6B, 6C, 6D, 6E, 73, 79, 80, 98, 99, 9A, 9I")
    Public ReadOnly CommonTables As New clDBPropertyString("CommonTables", "01, 02, 04, 06, 07, 08")

    Public ReadOnly DownloadAdditionalOwners As New clDBPropertyString("DownloadAdditionalOwners")

    Public ReadOnly UploadMaxRecords As New clDBPropertyInt("UploadMaxRecords", 1000)
    Public ReadOnly UploadMaxDeletedRecords As New clDBPropertyInt("UploadMaxDeletedRecords", 100)
    Public ReadOnly UploadMaxRecordsWithDocuments As New clDBPropertyInt("UploadMaxRecordsWithDocuments", 10)
    Public ReadOnly UploadMaxRequestSizeWithDocuments As New clDBPropertyInt("UploadMaxRequestSizeWithDocuments", 30)
    Public ReadOnly UploadMaxRuns As New clDBPropertyInt("UploadMaxRuns", 1000)

    Public ReadOnly DownloadMaxRecords As New clDBPropertyInt("DownloadMaxRecords", 10000)
    Public ReadOnly DownloadMaxRuns As New clDBPropertyInt("DownloadMaxRuns", 1000)

    'Legt die maximal erlaubte Dateigröße für das Hochladen von SharedFiles fest (in kb).
    Public ReadOnly UploadMaxDocumentSize As New clDBPropertyInt("UploadMaxDocumentSize", 2 * 1024)

    Public ReadOnly ConflictSolvingStrategy As New clDBPropertyString("ConflictSolvingStrategy", "classic")
    Public ReadOnly ConflictSolvingStrategyNonLogTables As New clDBPropertyString("ConflictSolvingStrategyNonLogTables", "classic")
    Public ReadOnly AlwaysCompleteTable As New clDBPropertyBoolean("AlwaysCompleteTable", False)

    Public ReadOnly AlwaysCheckReferences As New clDBPropertyBoolean("AlwaysCheckReferences", False)

    Public ReadOnly SyncProfiles As New clDBPropertyString("SyncProfiles")
    Public ReadOnly SyncUsername As New clDBPropertyString("SyncUsername")

    Public ReadOnly UseSyncPeek As New clDBPropertyBoolean("UseSyncPeek", True)

    Private _SyncUploadLocalFileNotFoundBehaviour As New clDBPropertyString("SyncUploadLocalFileNotFoundBehaviour", "AlwaysThrowException")

    Private _SyncUploadLocalCMSFileNotFoundBehaviour As New clDBPropertyString("SyncUploadLocalCMSFileNotFoundBehaviour", "AlwaysThrowException")

    Public ReadOnly DownloadOffsetSeconds As New clDBPropertyInt("DownloadOffsetSeconds", 7200)

    Public ReadOnly DownloadMissingEventFiles As New clDBPropertyBoolean("DownloadMissingEventFiles", True)
    Public ReadOnly ReturnChangesWithUpload As New clDBPropertyBoolean("ReturnChangesWithUpload", True)

    Public ReadOnly ActAsXmltransferServer As New clDBPropertyBoolean("ActAsXmltransferServer", False)

    Public ReadOnly CaseManagementSecondSetOfEyesComplianceFields As New clDBPropertyString("CaseManagementSecondSetOfEyesComplianceFields", "B0802,B0813,B0812,B0806,B0870,B0807,B0804,B0810,   B2802,B2804,B2805")
    Public ReadOnly CaseManagementSecondSetOfEyesVerifyFields As New clDBPropertyString("CaseManagementSecondSetOfEyesVerifyFields")

    Public ReadOnly CaseManagementFrontdeskSecondSetOfEyesComplianceFields As New clDBPropertyString("CaseManagementFrontdeskSecondSetOfEyesComplianceFields")
    Public ReadOnly CaseManagementFrontdeskSecondSetOfEyesVerifyFields As New clDBPropertyString("CaseManagementFrontdeskSecondSetOfEyesVerifyFields")

    Public ReadOnly CaseManagementSecondSetOfEyesComplianceNewRecordNotTrackingHours As New clDBPropertyInt("CaseManagementSecondSetOfEyesComplianceNewRecordNotTrackingHours", 4)

    Public ReadOnly CaseManagementProcessID As New clDBPropertyString("CaseManagementProcessID", "V00000003")

    Public ReadOnly NotificationSystemObserverTables As New clDBPropertyString("NotificationSystemObserverTables", "10,20,50,80,B0,21,2A,7C,H0,I0,P0,Q0,Q2,Q3,R0,R2,R7,S0,S3")
    Public ReadOnly NotificationSystemAdditionalNotificationTables As New clDBPropertyString("NotificationSystemAdditionalNotificationTables")

    Public ReadOnly SecondSetOfEyesSendPayments As New clDBPropertyBoolean("SecondSetOfEyesSendPayments", True)
    Public ReadOnly SecondSetOfEyesBankAccounts As New clDBPropertyBoolean("SecondSetOfEyesBankAccounts", False, True)
    Public ReadOnly SecondSetOfEyesReporting As New clDBPropertyBoolean("SecondSetOfEyesReporting", False, True)
    Public ReadOnly SecondSetOfEyesRiskManagement As New clDBPropertyBoolean("SecondSetOfEyesRiskManagement", False, True)
    Public ReadOnly SecondSetOfEyesTimeSeriesData As New clDBPropertyBoolean("SecondSetOfEyesTimeSeriesData", False, True)

    Public ReadOnly SecondSetOfEyesTokenSaleJobs As New clDBPropertyBoolean("SecondSetOfEyesTokenSaleJobs", True)

    Public ReadOnly EmailSpoolerSecondSetOfEyesRequired As New clDBPropertyBoolean("EmailSpoolerSecondSetOfEyesRequired", False)

#End Region 'Sync

#Region "Numberpatterns"

    Public ReadOnly CounterPatternKunde As New clDBPropertyString("CounterPatternKunde", "K#####")
    Public ReadOnly CounterPatternMitarbeiter As New clDBPropertyString("CounterPatternMitarbeiter", "VP####")
    Public ReadOnly CounterPatternVertrag As New clDBPropertyString("CounterPatternVertrag", "V1#####")
    Public ReadOnly CounterPatternCase As New clDBPropertyString("CounterPatternCase", "1####")
    Public ReadOnly CounterEditable As New clDBPropertyString("CounterEditable", "*")
    Public ReadOnly CounterStartT07ID As New clDBPropertyInt("CounterStartT07ID", 900000)

    Public ReadOnly AdditionalAllowedIDCharacters As New clDBPropertyString("AdditionalAllowedIDCharacters", "")

    Public ReadOnly WebCounterPatternT10 As New clDBPropertyString("WebCounterPatternT10", "")
    Public ReadOnly WebCounterPatternT50 As New clDBPropertyString("WebCounterPatternT50", "")
    Public ReadOnly WebCounterPatternT20 As New clDBPropertyString("WebCounterPatternT20", "")

#End Region

#End Region 'Properties

    Public Sub New()
        InitSettingsFromDataBase()
    End Sub

End Class
