' Sets up the batch-posting form for one or more accounting mandators. The constructors pick the
' mandator, initialise the contract filters of the edit, journal and export tabs, and open the
' dialog on the passed record. OnLoad later adapts icons, tooltips, title and target labels to
' that mandator's table. SetFilter can preset the created-date filter and a transaction to select
' before the form is shown, and RunDialog opens it on the tab matching the mode.
' SelectedAccountingMandator and oID are set in the constructor and read again in OnLoad, so they
' must be in place before the form loads.
Imports eAgentur.Meldewesen.Interfaces.IExchangeRatesMeldewesen
Imports mimevel.einvoice
Imports TXTextControl.Tools
Imports mimevel.crypto
Imports mimevel.interfaces

Partial Public Class frmStapelBuchung
	Inherits eAgentur.frmManagedForm

    Friend WithEvents filter_journal_Transaction As eAgentur.ucStapelBuchungFilterTransaction
    Friend WithEvents filter_journal_Contract As eAgentur.ucStapelBuchungFilterAccountingTarget
    Friend WithEvents filter_journal_DocumentDate As eAgentur.ucStapelBuchungFilterDocumentDate
    Friend WithEvents BindingNavigator As BindingNavigator
    Friend WithEvents BindingNavigatorCountItem As ToolStripLabel
    Friend WithEvents BindingNavigatorMoveFirstItem As ToolStripButton
    Friend WithEvents BindingNavigatorMovePreviousItem As ToolStripButton
    Friend WithEvents BindingNavigatorSeparator As ToolStripSeparator
    Friend WithEvents BindingNavigatorPositionItem As ToolStripTextBox
    Friend WithEvents BindingNavigatorSeparator1 As ToolStripSeparator
    Friend WithEvents BindingNavigatorMoveNextItem As ToolStripButton
    Friend WithEvents BindingNavigatorMoveLastItem As ToolStripButton
    Friend WithEvents Label1 As Label
    Friend WithEvents ctlForeignTrade As eAgentur.ucCustomFormDateField
    Friend WithEvents groupForeignCurrency As eAgentur.ucGroupBox
    Friend WithEvents cmdGetExchangeRate As MimevelControlsButton
    Friend WithEvents Label3 As Label
    Friend WithEvents ctlForeignRate As eAgentur.ucCustomFormTextBox
    Friend WithEvents ctlForeignCurrency As eAgentur.ucCustomFormComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ctlForeignValue As eAgentur.ucCustomFormTextBox
    Friend WithEvents ctlForeignSource As eAgentur.ucCustomFormComboBox
    Friend WithEvents comboTemplate As eAgentur.ucCustomFormComboBox
    Friend WithEvents groupTemplate As eAgentur.ucGroupBox
    Friend WithEvents cmdManageTemplates As MimevelControlsButton
    Friend WithEvents ctlIsForeignValue As eAgentur.ucCustomFormCheckBox
    Friend WithEvents cmdExchangeRate As MimevelControlsButton
    Friend WithEvents lblExchangeRateSource As Label

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		cmdShowJournalHistory.Image = mimevel.res.Image("log_16")
		BindingNavigatorMoveFirstItem.Image = mimevel.res.Image("arrow_first_16")
		BindingNavigatorMovePreviousItem.Image = mimevel.res.Image("arrow_prev_16")
		BindingNavigatorMoveNextItem.Image = mimevel.res.Image("arrow_next_16")
		BindingNavigatorMoveLastItem.Image = mimevel.res.Image("arrow_last_16")

		' The rate field takes its display format from field 60812 and falls back to "N6" when
		' that format is empty, so a rate of 1.2345678 is then shown with six decimals as
		' 1.234568.
		ctlForeignRate.FormatProvider = New clFormatProvider(If(mdTools.IsNotEmpty(FieldMap("60812").FieldFormat), FieldMap("60812").FieldFormat, "N6"), mdFieldmap.enFieldType.enFloat)

		'Create ToolTips
		For Each ctl As Control In {ctlCurrency, ctlValue, ctlDocumentDate, ctlDescription, ctlAccount, ctlContraAccount, ctlForeignTrade, ctlForeignValue, ctlForeignCurrency, ctlForeignRate}
			ToolTip.SetToolTip(ctl, _T("gelb hinterlegte Felder sind Pflichtfelder", Nothing))
		Next
		ToolTip.SetToolTip(cmdShowJournalHistory, _T("Historie zum öffnen und schließen von Buchungsperioden", Nothing))

		TranslateControl(Me)

		'Titel
		If Fonds.Count > 1 Then
			SetTitle(_TF("Stapelbuchung für Gesellschaft {0}", Fonds(0).Gesellschaft))
		ElseIf Not SelectedAccountingMandator Is Nothing Then
			' strLabel stays empty when TableID is none of "21", "2A" or "23", and the target
			' filters below then get an empty caption.
			Dim strLabel As String = String.Empty
			If SelectedAccountingMandator.TableID = "21" Then
				SetTitle(_TF("Stapelbuchung für Fonds {0}", SelectedAccountingMandator.Owner))
				' For a Fonds mandator, an oID whose table is not product-owned means the target
				' is a person or customer; otherwise the target is a holding or contract and the
				' target-ID fields are hidden.
				If Not oID Is Nothing AndAlso oID.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt Then
					strLabel = _T("Person/Kunde", Nothing)
				Else
					strLabel = _T("Beteiligung/Vertrag", Nothing)
					txtAccountingTargetTargetID.IsVisible = False
					ctlTargetID.IsVisible = False
					txtAccountingTargetRecordCaption.IsVisible = False
				End If
			ElseIf SelectedAccountingMandator.TableID = "2A" Then
				SetTitle(_TF("Stapelbuchung für Gesellschaft {0}", SelectedAccountingMandator.Key))
				lblFondsID.Text = _T("Gesellschaft", Nothing)
				strLabel = _T("Person/Kunde", Nothing)
			ElseIf SelectedAccountingMandator.TableID = "23" Then
				SetTitle(_TF("Stapelbuchung für Firma {0}", SelectedAccountingMandator.Key))
				lblFondsID.Text = _T("Firma", Nothing)
				strLabel = _T("Vermittler", Nothing)
			End If
			' The holding and contract number fields are replaced by generic "Ziel"/"Name" labels
			' in every case except a Fonds mandator whose oID is missing or product-owned.
			If SelectedAccountingMandator.TableID <> "21" OrElse (Not oID Is Nothing AndAlso oID.Table.OwnerType <> mdFieldmap.enOwnerType.enOwnerProdukt) Then
				lblBeteiligungsNr.Text = _T("Ziel", Nothing)
				lblVertragsNr.Text = _T("Name", Nothing)
				ctlVertragsNr.IsVisible = False
				ctlBeteiligungsNr.IsVisible = False
				ctlTargetID.IsVisible = DebugMode(True)
			End If
			' Only TabControls placed directly on the form and filter controls placed directly on
			' their pages are reached; nested ones keep their caption and table.
			For Each tabCtl As TabControl In Me.Controls.OfType(Of TabControl)()
				For Each page As TabPage In tabCtl.TabPages
					For Each filterCtrl As ucStapelBuchungFilterAccountingTarget In page.Controls.OfType(Of ucStapelBuchungFilterAccountingTarget)()
						filterCtrl.Text = strLabel
						filterCtrl.AccountingTargetTable = SelectedAccountingMandator.TableID
					Next
				Next
			Next
		Else
			' Reached with at most one Fonds and no mandator, and relies on Fonds holding at least
			' one entry.
			SetTitle(_TF("Stapelbuchung für Fonds {0}", If(mdTools.IsNotEmpty(Fonds(0).ProductNameLong), Fonds(0).ProductNameLong, Fonds(0).Owner)))
		End If
	End Sub

	Private mSelectTransactionAtLoad As clRowIdentifier

	Private mTransactions As clFondsTransactionCollection

	Public SelectedAccountingMandator As clRowIdentifier

	Private oID As clRowIdentifier

	''' <summary>
	''' strOwnerOrCompany is ignored: each fund string s becomes an identifier (s, s) on the PR
	''' table, so {"F1"} yields one identifier with key and owner "F1".
	''' </summary>
	<Obsolete("use constructor without strOwnerOrCompany instead")>
	Public Sub New(oDataBlock As clDataBlock, strOwnerOrCompany As String, arrFonds() As String, oID As clRowIdentifier)
		Me.New(oDataBlock, Array.ConvertAll(arrFonds, Function(s) New clRowIdentifier(s, s, xtbl.PR.Table)), oID)
	End Sub

	Public Sub New(oDataBlock As clDataBlock, arrAccountingMandators() As clRowIdentifier, oID As clRowIdentifier)
		' Change events stay suppressed and data checks stay off during setup, so initialising
		' controls does not trigger validation.
		MyBase.New(oDataBlock, False)
		Fonds = New List(Of clFonds)
		mbAllowFilterUpdates = True
		mbAllowDataChecks = False
		CurrentTrans = Nothing
		mbSuppressChangedEvents = True

		Me.oID = oID

		' Folds all passed mandators with mdTools.Min, starting from Nothing, so the title and
		' filters use the smallest one.
		Array.ForEach(arrAccountingMandators, Sub(o As clRowIdentifier) SelectedAccountingMandator = mdTools.Min(SelectedAccountingMandator, o))
		mTransactions = New clFondsTransactionCollection(oDataBlock)

		InitializeComponent()
		Initialized = True

		' Fonds is a fresh list here, so the mandator branch is used unless it has been filled by
		' this point.
		If Not Fonds Is Nothing AndAlso Fonds.Count > 0 Then
			filter_edit_Contract.InitFonds(Fonds, Fonds(0))
			filter_journal_Contract.InitFonds(Fonds, Fonds(0))
			filter_export_Contract.InitFonds(Fonds, Fonds(0))
		Else
			' Needs at least one entry in arrAccountingMandators.
			filter_edit_Contract.InitAccountingMandator(arrAccountingMandators(0))
			filter_journal_Contract.InitAccountingMandator(arrAccountingMandators(0))
			filter_export_Contract.InitAccountingMandator(arrAccountingMandators(0))
		End If

		If Not oID Is Nothing Then
			' Table IDs 80, 20, 21, 2A and 23 are opened directly; any other record is resolved to
			' its accounting target and opened under the first mandator.
			Select Case oID.TableID
				Case "80"
					InitDialog(oID, Nothing)
				Case "20"
					InitDialog(oID, Nothing)
				Case "21"
					InitDialog(oID, Nothing)
				Case "2A"
					InitDialog(oID, Nothing)
				Case "23"
					InitDialog(oID, Nothing)
				Case Else
					InitDialog(arrAccountingMandators(0), clAccountingTarget.GetAccountingTarget(oDataBlock, oID, Nothing).Identifier)

			End Select
		Else
			' Without oID, the first mandator in array order replaces the minimum chosen above.
			SelectedAccountingMandator = arrAccountingMandators(0)
			InitDialog(Nothing, Nothing)
		End If
		Icon = Icon.FromHandle(mimevel.res.Icons.transactionsglobal_32.GetHicon())
	End Sub

	Friend Sub SetFilter(oFilter As clTransactionFilter)
		' The created-date filter is only set when both bounds exist. The creator is cleared only
		' for an all-creators filter without a name, and left untouched when neither case applies.
		If oFilter.From IsNot Nothing AndAlso oFilter.Until IsNot Nothing Then
			filter_edit_Created.mctrCreatedFrom.DateValue = oFilter.From
			filter_edit_Created.mctrCreatedUntil.DateValue = oFilter.Until
			filter_edit_Created.Checked = True
			If oFilter.FilterAllCreators AndAlso mdTools.IsEmpty(oFilter.Creator) Then
				filter_edit_Created.mctrCreator.Text = String.Empty
			ElseIf mdTools.IsNotEmpty(oFilter.Creator) Then
				filter_edit_Created.mctrCreator.Text = oFilter.Creator
			End If
		End If
		' A Nothing identifier keeps any transaction selection stored earlier.
		If Not oFilter.SelectTransactionIdentifier Is Nothing Then
			mSelectTransactionAtLoad = oFilter.SelectTransactionIdentifier
		End If
	End Sub

	Public Sub RunDialog(lMode As enStapelBuchungMode)
		' The mode value is used directly as the tab index, so the enum order must match the order
		' of the tab pages.
		tabMain.SelectedIndex = lMode
		ShowDialogWithPos()
	End Sub

End Class
