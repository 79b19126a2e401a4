' Declares the child controls of a managed form, plus a little form state: a public list of
' clFonds, three Boolean flags and the transaction currently being worked on. The controls are
' WithEvents fields, so Handles clauses elsewhere in the partial class can bind to their events.
' Construction only runs InitializeComponent, which creates the controls and assigns these fields.
Imports System.Drawing.Text
Imports mimevel.common
Imports mimevel.einvoice
Imports eAgentur.Net
Imports eAgentur.Net.BankTools
Imports eAgenturNET.libBanking.Sepa.Boundary.Pain
Imports eAgenturNET.libBanking.Config
Imports mimevel.common.XiText
Imports mimevel
Imports System.Net.Sockets
Imports System.Security.Cryptography.Pkcs


Partial Public Class frmStapelBuchung
    Inherits frmManagedForm

    ''' <summary>
    ''' Friend WithEvents lets other code in the assembly reach each control. Each assignment to one
    ''' of these fields detaches the Handles-declared handlers from the old instance and attaches
    ''' them to the new one.
    ''' </summary>
    Friend WithEvents ctlDocumentDate As ucCustomFormDateField
    Friend WithEvents valDocumentDate As ucCustomFormValidationResult
    Friend WithEvents ctlValutaDate As ucCustomFormDateField
    Friend WithEvents valValutaDate As ucCustomFormValidationResult
    Friend WithEvents ctlComment As ucCustomFormTextBox
    Friend WithEvents ctlDescription As ucCustomFormTextBox
    Friend WithEvents ctlDocumentNo As ucCustomFormTextBox
    Friend WithEvents ctlValue As ucCustomFormTextBox
    Friend WithEvents ctlFondsID As ucCustomFormTextBox
    Friend WithEvents ctlIndex As ucCustomFormTextBox
    Friend WithEvents ctlExportDate As ucCustomFormTextBox
    Friend WithEvents ctlExportUser As ucCustomFormTextBox
    Friend WithEvents ctlCreatedDate As ucCustomFormTextBox
    Friend WithEvents ctlCreatedUser As ucCustomFormTextBox
    Friend WithEvents ctlJournalDate As ucCustomFormTextBox
    Friend WithEvents ctlJournalUser As ucCustomFormTextBox
    Friend WithEvents ctlTransaction As ucCustomFormTextBox
    Friend WithEvents groupDetails As ucGroupBox
    Friend WithEvents groupDetails2 As ucGroupBox
    Friend WithEvents lbHaben As Label
    Friend WithEvents gridTrans As ucDataGridView
    Friend WithEvents cmdChooseObject As MimevelControlsButton
    Friend WithEvents groupExportOptions As ucGroupBox
    Friend WithEvents radioFileDoubleLine As ucCustomFormRadioButton
    Friend WithEvents radioFileSingleLine As ucCustomFormRadioButton
    Friend WithEvents chkCreateExportReceipt As ucCustomFormCheckBox
    Friend WithEvents cmdNewTransaction2 As MimevelControlsButton
    Friend WithEvents chkShowOnly1000 As ucCustomFormCheckBox
    Friend WithEvents lblStorno As Label
    Friend WithEvents cmdShowJournalHistory As MimevelControlsButton
    Friend WithEvents ToolTip As ToolTip
    ''' <summary>
    ''' Filter controls come in prefixed sets (filter_export_, filter_journal_, filter_new_) that
    ''' reuse the same control types. For example, ucStapelBuchungFilterCreated has three separate
    ''' instances, so each set keeps its own filter state.
    ''' </summary>
    Friend WithEvents filter_export_Exported As ucStapelBuchungFilterExported
    Friend WithEvents filter_export_AccountType As ucStapelBuchungFilterAccountType
    Friend WithEvents filter_export_Contract As ucStapelBuchungFilterAccountingTarget
    Friend WithEvents tabExport As TabPage
    Friend WithEvents filter_export_Journaled As ucStapelBuchungFilterJournaled
    Friend WithEvents filter_export_DocumentDate As ucStapelBuchungFilterDocumentDate
    Friend WithEvents filter_export_Created As ucStapelBuchungFilterCreated
    Friend WithEvents filter_export_Transaction As ucStapelBuchungFilterTransaction
    Friend WithEvents cmdExportTransactionsTest As MimevelControlsButton
    Friend WithEvents cmdExportTransactions As MimevelControlsButton
    Friend WithEvents filter_journal_Journaled As ucStapelBuchungFilterJournaled
    Friend WithEvents filter_new_Created As ucStapelBuchungFilterCreated
    Friend WithEvents cmdNewTransaction As MimevelControlsButton
    Friend WithEvents filter_journal_Account As ucStapelBuchungFilterAccount
    Friend WithEvents filter_journal_AccountType As ucStapelBuchungFilterAccountType
    Friend WithEvents filter_journal_Created As ucStapelBuchungFilterCreated

    ''' <summary>
    ''' The list is public and created eagerly, so callers can add to it without first checking for
    ''' Nothing.
    ''' </summary>
    Public Fonds As New List(Of clFonds)

    Private mbAllowFilterUpdates As Boolean = True

    Private mbAllowDataChecks As Boolean = False

    ''' <summary>
    ''' This starts as Nothing, so any code reading it must handle the case where no transaction is
    ''' set.
    ''' </summary>
    Private Property CurrentTrans As clFondsTransaction_new = Nothing

    Private mbSuppressChangedEvents As Boolean = True

    ''' <summary>
    ''' All controls are Nothing until InitializeComponent returns, so anything that touches a
    ''' control must run after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
