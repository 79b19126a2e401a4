Partial Class frmConfigurationManagement
    Inherits frmManagedForm

    Friend WithEvents chkCompileJavaScripts As ucCustomFormCheckBox
    Friend WithEvents dgvConfigErrors As ucDataGridView
    Friend WithEvents btnDeleteBE_PaymentAccountLockFields As MimevelControlsButton
    Friend WithEvents frmDeprecatedFields As ucGroupBox
    Friend WithEvents chkPushRenames As ucCustomFormCheckBox
    Friend WithEvents chkShowRenames As ucCustomFormCheckBox
    Friend WithEvents UcSplitter1 As ucSplitter
    Friend WithEvents chkCompileNetScripts As ucCustomFormCheckBox
    Friend WithEvents frmRefresh As ucGroupBox
    Friend WithEvents GroupBox2 As ucGroupBox
    Friend WithEvents btCheckConfig As ucCustomFormButton
    Friend WithEvents btnUpdateConfigManagement As MimevelControlsButton
    Friend WithEvents GroupBox1 As ucGroupBox
    Friend WithEvents txtConfigManagementVersion As ucCustomFormTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents lblInfo As Label
    Friend WithEvents tabManagement As TabPage
    Friend WithEvents btnRecalcHashes As MimevelControlsButton
    Friend WithEvents btnPullRepo As MimevelControlsButton
    Friend WithEvents btnIgnoreElement As ucCustomFormButton
    Friend WithEvents btnRemoveDefaultForms As ucCustomFormButton
    Friend WithEvents btnSetStandard As ucCustomFormButton
    Friend WithEvents tabi18nConfig As TabPage
    Friend WithEvents lvi18nChanges As ucCustomDataGridView
    Friend WithEvents ProgressBar As ucSpecialProgress
    Friend WithEvents frmProgress As ucCustomFormGroupBox
    Friend WithEvents btRecalcFileHashes As ucCustomFormButton
    Friend WithEvents tabDalmeRiaConfig As TabPage
    Friend WithEvents tabDBConfig As TabPage
    Friend WithEvents tabSettingsConfig As TabPage
    Friend WithEvents tabCMSConfig As TabPage
    Friend WithEvents lvDalmeRiaChanges As ucCustomDataGridView
    Friend WithEvents lvDataBaseChanges As ucCustomDataGridView
    Friend WithEvents lvSettingChanges As ucCustomDataGridView
    Friend WithEvents lvCMSChanges As ucCustomDataGridView
    Friend WithEvents btnFixWrongXMLInRepository As ucCustomFormButton
    Friend WithEvents frmPowerFunctions As ucGroupBox
    Friend WithEvents btCheckRealFileHashes As ucCustomFormButton
    Friend WithEvents SearchCommitItems As ucTextBoxWithClearAndTimout
    Friend WithEvents btnCompareStandard As ucCustomFormButton
    Friend WithEvents ShowCurrentApply As ucCustomFormCheckBox
    Friend WithEvents AddOnWebserver As ucCustomFormCheckBox
    Friend WithEvents comboBranch As ucCustomFormComboBox
    Friend WithEvents configTabs As ucCustomFormTabControl
    Friend WithEvents tabSystemConfig As TabPage
    Friend WithEvents tabProductConfig As TabPage
    Friend WithEvents lvProductChanges As ucCustomDataGridView
    Friend WithEvents btRemoveEmptyFieldsFromRepository As ucCustomFormButton
    Friend WithEvents AllCommits As ucCustomFormCheckBox

    Private listElements As New clBindingListView(Of clConfigurationElement)
    Private listProductElements As New clBindingListView(Of clConfigurationElement)
    Private listAccountingElemments As New clBindingListView(Of clConfigurationElement)
    Private listDalmeRiaElements As New clBindingListView(Of clConfigurationElement)
    Private listDataBaseElements As New clBindingListView(Of clConfigurationElement)
    Private listSettingElements As New clBindingListView(Of clConfigurationElement)
    Private listCMSElements As New clBindingListView(Of clConfigurationElement)
    Private listi18nElements As New clBindingListView(Of clConfigurationElement)
    Private listCommits As New clBindingListView(Of clGitLabCommitElement)
    Private listCommitedFiles As New clBindingListView(Of clGitLabCommitedFile)
    Private nCurrentGetChanges As Integer = 0
    Private bOnGetCommits As Boolean = False
    Private bSwitchBranchAllowed As Boolean = False
    Private bClosed As Boolean = False
    Private mbDataChecked As Boolean = False
    Private mbDataOkay As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
