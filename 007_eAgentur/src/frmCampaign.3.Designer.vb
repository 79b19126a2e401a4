Partial Class frmCampaign
    Inherits eAgentur.frmDataPaneForm

    Friend WithEvents cboPrintSpoolerDocumentsPrinter As eAgentur.ucPrinterCombo
    Friend WithEvents frCombine As eAgentur.UI.ucCustomFormGroupBox
    Friend WithEvents frA2A As eAgentur.UI.ucCustomFormGroupBox
    Friend WithEvents Label14 As Label
    Public WithEvents cboPrintSpoolerDocumentsPreLetterReport As eAgentur.ucSearchBox
    Friend WithEvents Label15 As Label
    Friend WithEvents cboAction As ComboBox
    Friend WithEvents btnChangesParameters As MimevelControlsButton
    Friend WithEvents cmdSelectExportDir As eAgentur.UI.ucCustomFormPictureButton
    Public WithEvents frPrintTransaction As eAgentur.UI.ucCustomFormGroupBox
    Friend WithEvents cmdSelectExportDirTransactionPrint As eAgentur.UI.ucCustomFormPictureButton
    Friend WithEvents txtExportDirTransactionPrint As eAgentur.UI.ucCustomFormTextBox
    Friend WithEvents lblReportTransactionPrint As Label
    Friend WithEvents lblPrinterTransactionPrint As Label
    Friend WithEvents lblExportDirTransactionPrint As eAgentur.UI.ucCustomFormLabel
    Public WithEvents chkOpenMasterFileTransactionPrint As eAgentur.UI.ucCustomFormCheckBox
    Public WithEvents chkOpenFilesTransactionPrint As eAgentur.UI.ucCustomFormCheckBox
    Public WithEvents chkArchiveTransactionPrint As UI.ucCustomFormCheckBox
    Public WithEvents searchTransReport As ucSearchBox
    Public WithEvents cbTransPrinters As UI.ucCustomFormComboBox
    Friend WithEvents lblBerechnung As UI.ucCustomFormLabel
    Friend WithEvents lblCalcRun As UI.ucCustomFormLabel
    Friend WithEvents lblTransaktion As UI.ucCustomFormLabel
    Friend WithEvents lblTransReportInfo As Label
    Friend WithEvents txtCalcRunItem As UI.ucCustomFormTextBox
    Friend WithEvents txtTransaction As UI.ucCustomFormTextBox
    Friend WithEvents txtCalcRun As UI.ucCustomFormTextBox
    Friend WithEvents cmdEditChargeReport As eAgentur.UI.ucCustomFormButton
    Public WithEvents sbCaseType As ucSearchBox
    Friend WithEvents lblCaseType As UI.ucCustomFormLabel
    Friend WithEvents cmdEditCaseType As eAgentur.UI.ucCustomFormPictureButton
    Friend WithEvents RecipientsSearchTextBox As ucTextBoxWithClearAndTimout
    Friend WithEvents lblOnlinePublishDate As UI.ucCustomFormLabel
    Friend WithEvents txtOnlinePublishDate As UI.ucCustomFormDateField
    Friend WithEvents lblOnlinePublishDateTransactionPrint As UI.ucCustomFormLabel
    Friend WithEvents txtOnlinePublishDateTransactionPrint As UI.ucCustomFormDateField
    Friend WithEvents lblLetterReason As eAgentur.UI.ucCustomFormLabel
    Friend WithEvents cboLetterReason As eAgentur.UI.ucCustomFormComboBox
    Friend WithEvents lblLetterReasonTransactionPrint As eAgentur.UI.ucCustomFormLabel
    Friend WithEvents cboLetterReasonTransactionPrint As eAgentur.UI.ucCustomFormComboBox
    Friend WithEvents lblPrintSpoolerDocumentsLetterReason As Label
    Friend WithEvents cboPrintSpoolerDocumentsLetterReason As eAgentur.UI.ucCustomFormComboBox
    Public WithEvents cbSplitMasterFile As eAgentur.UI.ucCustomFormComboBox
    Public WithEvents cbSplitMasterFileTransactionPrint As eAgentur.UI.ucCustomFormComboBox
    Friend WithEvents lblSplitMasterFileTransactionPrint As eAgentur.UI.ucCustomFormLabel
    Friend WithEvents lblSplitMasterFile As eAgentur.UI.ucCustomFormLabel
    Friend WithEvents frCreateTags As eAgentur.UI.ucCustomFormGroupBox
    Friend WithEvents lblTagType As eAgentur.UI.ucCustomFormLabel

End Class
