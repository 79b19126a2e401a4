Partial Class frmCampaign
    Inherits eAgentur.frmDataPaneForm

    Friend WithEvents cboPrintSpoolerDocumentsPrinter As eAgentur.ucPrinterCombo
    Friend WithEvents frCombine As eAgentur.ucCustomFormGroupBox
    Friend WithEvents frA2A As eAgentur.ucCustomFormGroupBox
    Friend WithEvents Label14 As Label
    Public WithEvents cboPrintSpoolerDocumentsPreLetterReport As eAgentur.ucSearchBox
    Friend WithEvents Label15 As Label
    Friend WithEvents cboAction As ComboBox
    Friend WithEvents btnChangesParameters As MimevelControlsButton
    Friend WithEvents cmdSelectExportDir As eAgentur.ucCustomFormPictureButton
    Public WithEvents frPrintTransaction As eAgentur.ucCustomFormGroupBox
    Friend WithEvents cmdSelectExportDirTransactionPrint As eAgentur.ucCustomFormPictureButton
    Friend WithEvents txtExportDirTransactionPrint As eAgentur.ucCustomFormTextBox
    Friend WithEvents lblReportTransactionPrint As Label
    Friend WithEvents lblPrinterTransactionPrint As Label
    Friend WithEvents lblExportDirTransactionPrint As eAgentur.ucCustomFormLabel
    Public WithEvents chkOpenMasterFileTransactionPrint As eAgentur.ucCustomFormCheckBox
    Public WithEvents chkOpenFilesTransactionPrint As eAgentur.ucCustomFormCheckBox
    Public WithEvents chkArchiveTransactionPrint As ucCustomFormCheckBox
    Public WithEvents searchTransReport As ucSearchBox
    Public WithEvents cbTransPrinters As ucCustomFormComboBox
    Friend WithEvents lblBerechnung As ucCustomFormLabel
    Friend WithEvents lblCalcRun As ucCustomFormLabel
    Friend WithEvents lblTransaktion As ucCustomFormLabel
    Friend WithEvents lblTransReportInfo As Label
    Friend WithEvents txtCalcRunItem As ucCustomFormTextBox
    Friend WithEvents txtTransaction As ucCustomFormTextBox
    Friend WithEvents txtCalcRun As ucCustomFormTextBox
    Friend WithEvents cmdEditChargeReport As eAgentur.ucCustomFormButton
    Public WithEvents sbCaseType As ucSearchBox
    Friend WithEvents lblCaseType As ucCustomFormLabel
    Friend WithEvents cmdEditCaseType As eAgentur.ucCustomFormPictureButton
    Friend WithEvents RecipientsSearchTextBox As ucTextBoxWithClearAndTimout
    Friend WithEvents lblOnlinePublishDate As ucCustomFormLabel
    Friend WithEvents txtOnlinePublishDate As ucCustomFormDateField
    Friend WithEvents lblOnlinePublishDateTransactionPrint As ucCustomFormLabel
    Friend WithEvents txtOnlinePublishDateTransactionPrint As ucCustomFormDateField
    Friend WithEvents lblLetterReason As eAgentur.ucCustomFormLabel
    Friend WithEvents cboLetterReason As eAgentur.ucCustomFormComboBox
    Friend WithEvents lblLetterReasonTransactionPrint As eAgentur.ucCustomFormLabel
    Friend WithEvents cboLetterReasonTransactionPrint As eAgentur.ucCustomFormComboBox
    Friend WithEvents lblPrintSpoolerDocumentsLetterReason As Label
    Friend WithEvents cboPrintSpoolerDocumentsLetterReason As eAgentur.ucCustomFormComboBox
    Public WithEvents cbSplitMasterFile As eAgentur.ucCustomFormComboBox
    Public WithEvents cbSplitMasterFileTransactionPrint As eAgentur.ucCustomFormComboBox
    Friend WithEvents lblSplitMasterFileTransactionPrint As eAgentur.ucCustomFormLabel
    Friend WithEvents lblSplitMasterFile As eAgentur.ucCustomFormLabel
    Friend WithEvents frCreateTags As eAgentur.ucCustomFormGroupBox
    Friend WithEvents lblTagType As eAgentur.ucCustomFormLabel

End Class
