' Drives a multi-page quick-capture wizard that creates a contract together with its customer,
' address, bank account and documents in the shared DataBlock. A start button picks a mode and a
' page list, and InitPages removes the unused tab panels and builds one breadcrumb per page. Each
' TabManager navigation then runs the InitStep routine of the page being entered, and these
' routines fill custom forms from the DataBlock and switch the breadcrumb that follows between
' enabled and disabled. In preentered mode, validating the contract number runs FindData and
' GetData and keeps the imported rows in moRows, and later steps copy clones of them back whenever
' data must be reset. TabManager_Done saves the forms in page order and closes the dialog with OK.
Imports System.ComponentModel
Imports eAgentur.clContractTools
Imports eAgentur.clStrUtil
Imports eAgentur.mdEnums
Imports eAgentur.mdErrorHandler
Imports eAgentur.mdGlobals
Imports eAgentur.mdTools
Imports mimevel.res

''' <summary>
''' State lives in fields that persist while the user moves back and forth between pages, so each
''' page's custom form is created on first entry and then reused rather than rebuilt.
''' </summary>
Public Class frmNewData
    Inherits frmManagedForm

#Region "Declarations"

    ' Page mode
    Public Mode As enDataMode

    ' Pages to be displayed
    Public Pages As New List(Of enDataPages)

    ' the list of breadcrumbs to be drawn
    Public Breadcrumbs As New List(Of ucBreadcrumb)

    ''' <summary>
    ''' InitStep1 grants import rights (True, True) for exactly these table IDs in moRights before
    ''' any import is built from the data acquisition data.
    ''' </summary>
    Private arrPossibleTables() As String = New String() {"10", "20", "B2", "B0", "50", "B3"}

    ' the current default key of table 20
    Private mstrDefaultKey As String

    ''' <summary>
    ''' Owner used for the contract identifier in steps 2, 5 and 7 and written as field 20003 when
    ''' saving; it is set from the tree or from the imported contract row's Owner.
    ''' </summary>
    Private mstrProduct As String
    ''' <summary>
    ''' The tariff written to field 20629 in step 5; it is Nothing when a product rather than a
    ''' tariff is selected, or when the imported row has no 20629 field.
    ''' </summary>
    Private mstrTarif As String

    ''' <summary>
    ''' Accepted contract number; it is empty until validation succeeds and is cleared again before
    ''' each new lookup, so InitStep4 refuses to run while it is empty.
    ''' </summary>
    Private mstrContractNo As String

    'Key must be xtbl.KU or xtbl.AD, data rows are collected at the beginning. This is necessary because step 2
    'should not clear the input fields, even if the person was changed in step 4 ("Kunde suchen")
    Private moRows As clImport.clImportRowContainer

    'During step 4, a row may be changed from xtbl.AD to xtbl.KU. If the user goes back to step 4 and switches from xtbl.KU
    'to xtbl.AD at step 3, the original B0 row must be restored, otherwise all entereed data is lost.
    Private moOriginalNewAddressRow As clRowData = Nothing

    ' Table permissions from data acquisition script
    Private moRights As New Dictionary(Of TableMap.Entry, clImport.clImportRights)

    ''' <summary>
    ''' Document form on the scan-before page, created and filled once in InitStep2 and notified to
    ''' save in TabManager_Done.
    ''' </summary>
    Private moCFDocs1 As ucCustomForm

#End Region

    ''' <summary>
    ''' The tab panels are added in the order Tab1 to Tab8 so that the numeric values of
    ''' enDataPages, which run from 1 to 8, match the panel names InitPages removes by number.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TabManager.MainControl.Controls.Add(Tab1)
        TabManager.MainControl.Controls.Add(Tab2)
        TabManager.MainControl.Controls.Add(Tab3)
        TabManager.MainControl.Controls.Add(Tab4)
        TabManager.MainControl.Controls.Add(Tab5)
        TabManager.MainControl.Controls.Add(Tab6)
        TabManager.MainControl.Controls.Add(Tab7)
        TabManager.MainControl.Controls.Add(Tab8)

        ' Set after InitializeComponent, so CheckedChanged events raised by the two group
        ' checkboxes during designer setup leave their handlers without doing anything.
        Initialized = True
        Me.Icon = Icon.FromHandle(Icons.basket_16.GetHicon)

    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        SetTitle(_T("Schnellerfassung starten"))

        ' Unsaved rows are listed always while the wizard is open; OnFormClosing switches this
        ' back to enNever before the base class closes the form.
        DataBlock.ListUnsavedRows = clDataBlock.enListUnsavedRowsMode.enAlways
    End Sub

    ''' <summary>
    ''' Draws a one-pixel light-gray separator along the bottom edge; Height - 1 is used because
    ''' Height itself lies just outside the panel's drawable area.
    ''' </summary>
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

        Dim g As Graphics = e.Graphics
        Dim myPen As New Pen(Color.LightGray)

        g.DrawLine(myPen,
                   0,
                   Panel1.Height - 1,
                   Panel1.Width,
                   Panel1.Height - 1)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)

        DataBlock.ListUnsavedRows = clDataBlock.enListUnsavedRowsMode.enNever

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Disabled breadcrumbs ignore clicks, so the user cannot jump ahead of the last page that the
    ''' current page has unlocked.
    ''' </summary>
    Public Sub BreadCrumb_Clicked(sender As Object, e As EventArgs)

        Dim oBC As ucBreadcrumb = sender

        If oBC.Status = ucBreadcrumb.enStatus.enDisabled Then

            Exit Sub
        End If

        ' Uses the breadcrumb control's TabIndex property as the panel index;
        ' TabManager_BeforeNavigate still checks the target breadcrumb before the jump takes
        ' place.
        TabManager.ShowPanel(oBC.TabIndex)
    End Sub

    ''' <summary>
    ''' Whatever parent the caller passes, the base dialog is always shown with Nothing as its
    ''' parent.
    ''' </summary>
    Public Overloads Overrides Function ShowDialogWithPos(Optional parent As Form = Nothing) As DialogResult

        ' ignore the given parameter
        Return MyBase.ShowDialogWithPos(Nothing)
    End Function

    Private Sub TabManager_BeforeNavigate(nTabBefore As Integer, nTabAfter As Integer, Direction As ucTabManager.enTabDirection, ByRef Cancel As Boolean) Handles TabManager.BeforeNavigate

        ' Navigation to a disabled page is cancelled, so Next and breadcrumb clicks alike stop at
        ' the first page that is not unlocked yet.
        Cancel = (Breadcrumbs(nTabAfter).Status = ucBreadcrumb.enStatus.enDisabled)
        Breadcrumbs(nTabAfter).Refresh()

    End Sub

    ''' <summary>
    ''' Recomputes every breadcrumb status from the target page and then runs that page's InitStep,
    ''' so entering a page always re-synchronises its form with the DataBlock.
    ''' </summary>
    Private Sub TabManager_Navigate(nTabIndexBefore As Integer, nTabIndexAfter As Integer, Direction As ucTabManager.enTabDirection) Handles TabManager.Navigate

        ' The page being left is first reset to normal; the loop below then marks it as worked
        ' when it lies before the target page.
        Breadcrumbs(nTabIndexBefore).Status = ucBreadcrumb.enStatus.enNormal
        Breadcrumbs(nTabIndexBefore).Refresh()

        Dim nTabIDBefore As enDataPages = Breadcrumbs(nTabIndexBefore).Tag
        Dim nTabID As enDataPages = Breadcrumbs(nTabIndexAfter).Tag

        For Each oBC As ucBreadcrumb In Breadcrumbs

            Dim nTabIDcurr As enDataPages = oBC.Tag

            If oBC.Status = ucBreadcrumb.enStatus.enDisabled Then

                Continue For
            End If

            ' Pages are compared by enum value, not by list index. For example, in manual mode
            ' (pages 1, 3, 4, 5, 6, 7), entering page 4 marks pages 1 and 3 as worked, page 4 as
            ' active and pages 5 to 7 as normal, while disabled ones stay disabled.
            If nTabIDcurr < nTabID Then

                oBC.Status = ucBreadcrumb.enStatus.enWorked
            End If

            If nTabIDcurr = nTabID Then

                oBC.Status = ucBreadcrumb.enStatus.enActive
            End If

            If nTabIDcurr > nTabID Then

                oBC.Status = ucBreadcrumb.enStatus.enNormal
            End If

            oBC.Refresh()
        Next

        'update collected rows from data acquisition script in step 3

        Select Case nTabID
            ' Select Case runs the InitStep routine of the page being entered, in every direction,
            ' so each InitStep must be safe to run more than once.
            Case enDataPages.en1ContractNo

                InitStep1()

            Case enDataPages.en2ScanBefore

                InitStep2()

            Case enDataPages.en3SearchCustomer

                ' Only going back from step 4 to step 3 needs this handling; entering step 3
                ' forward just runs InitStep3.
                If Direction = ucTabManager.enTabDirection.enPrev Then

                    ' Show confirmation, if new data is not corresponding to already inserted data
                    If (ShowInfo(_T("Änderungen verwerfen?"),
                        _T("Sollen bisher eingegebene Stammdaten und Kontoverbindungen gelöscht werden?"),
                        Nothing,
                        Nothing,
                        New String() {_T("Verwerfen") & "|1000", _T("Beibehalten") & "|2000"}) = 1000) Then

                        ' Discarding restores the bank-account and address rows from moRows and
                        ' sets mbStep4Initial, so InitStep4 rebuilds the customer page on the next
                        ' entry.
                        ResetDataBlockOnPersonChanged()
                        mbStep4Initial = True

                    Else

                        ' keep the entered data: save it to the datablock

                        If (moCFCustomer.Controls.Count = 1 AndAlso TypeOf moCFCustomer.Controls(0) Is ucAddress) Then

                            DataBlock.GatherControlDataForUpdate(moCFCustomer.Controls(0).Controls,
                                                                 "B0", False, False, False, Nothing)
                        End If

                        ' With the flag cleared, InitStep4 keeps the current customer form unless
                        ' the customer key changes.
                        mbStep4Initial = False
                    End If

                    ' Each imported row goes into the DataBlock as a clone, so edits on later
                    ' pages never change the copies kept in moRows, and each clone is marked
                    ' enPreparedForAdding.
                    If moRows IsNot Nothing Then

                        For Each oDataRows As KeyValuePair(Of TableMap.Entry, clRowData) In moRows
                            ' save data gathered from data acquisition script to the real DataBlock
                            DataBlock.Rows.AddOrSet(oDataRows.Key, oDataRows.Value.Clone())
                            DataBlock.Rows(oDataRows.Key).Status = clRowData.enRowStatus.enPreparedForAdding

                        Next
                    Else

                        ' Without imported rows (manual mode), the customer row is cloned as a new
                        ' row under the current customer key instead of being restored from import
                        ' data.
                        If DataBlock.Rows.ContainsKey(xtbl.KU.Table) Then
                            DataBlock.Rows(xtbl.KU.Table) = DataBlock.Rows(xtbl.KU.Table).CloneForAddNew(mridCustomerID.Key)
                        End If

                        ' The address row is replaced by a new-row clone only while its status is
                        ' still enEmpty, so address data already entered is kept.
                        If DataBlock.Rows.ContainsKey(xtbl.AD.Table) AndAlso
                            DataBlock.Rows(xtbl.AD.Table).Status = clRowData.enRowStatus.enEmpty Then

                            DataBlock.Rows(xtbl.AD.Table) = DataBlock.CloneRowForAddNew(xtbl.AD.Table)
                        End If

                        If DataBlock.Rows.ContainsKey(xtbl.KV.Table) Then

                            DataBlock.Rows(xtbl.KV.Table) = DataBlock.CloneRowForAddNew(xtbl.KV.Table)
                            ' The bank-account row is linked to the address key B0000 through
                            ' B26B0 when new addresses are used, and otherwise to the customer key
                            ' 10000 through B2610.
                            If Settings.DBProps.UseNewAddresses.Value Then

                                DataBlock.SetFieldData("B26B0", DataBlock("B0000").Value)
                            Else

                                DataBlock.SetFieldData("B2610", DataBlock("10000").Value)
                            End If
                        End If
                    End If
                End If

                ' InitStep3 creates the search dialog only on the first entry, so the row handling
                ' above is the only thing that refreshes data on later returns.
                InitStep3()

            Case enDataPages.en4EditCustomer

                ' Customer and new-customer decisions are only re-evaluated when step 4 is entered
                ' directly from step 3, not when the user comes back from step 5.
                If nTabIDBefore = enDataPages.en3SearchCustomer Then

                    TransitionFromStep3ToStep4()
                End If

                InitStep4()

            Case enDataPages.en5EditContract

                InitStep5()

            Case enDataPages.en6EditBankAccount

                InitStep6()

            Case enDataPages.en7ScanLater

                InitStep7()

            Case enDataPages.en8AssignDocuments

                ' Only rows whose table ID is "C0" are copied here; they get status enReady rather
                ' than enPreparedForAdding, and a missing Owner falls back to the default owner of
                ' xtbl.FE.
                For Each oDataRows As KeyValuePair(Of TableMap.Entry, clRowData) In moRows

                    'again, save data gathered from data acquisition script to the real DataBlock
                    If oDataRows.Key.TableID = "C0" Then

                        DataBlock.Rows.AddOrSet(oDataRows.Key, oDataRows.Value.Clone())
                        DataBlock.Rows(oDataRows.Key).Status = clRowData.enRowStatus.enReady

                        If IsEmpty(DataBlock.Rows(oDataRows.Key).Owner) Then

                            DataBlock.Rows(oDataRows.Key).Owner = xtbl.FE.Table.DefaultOwner
                        End If
                    End If
                Next

                InitStep8()

        End Select

        ShowStatus(nTabID)

        'Keep the status of the next page in sync with the current page

        Dim nTabIndexNext = nTabIndexAfter + 1
        ' The next breadcrumb's own status is passed back to SetNextPageStatus, so the Next button
        ' and the disabling of later pages match that status after each navigation.
        If Breadcrumbs.Count > nTabIndexNext Then SetNextPageStatus(Breadcrumbs(nTabIndexNext).Status)

    End Sub

    ''' <summary>
    ''' Reload rows KV, ZK, AD from original data acquisition script after user changed a person
    ''' in step 3
    ''' </summary>
    Private Sub ResetDataBlockOnPersonChanged()

        ' During step 4, a customer can be changed by typing in a different C0000 customer number.
        ' The old account (KV0) or address row (B0) is then replaced by one of the new customer.

        ' All three rows are collected at the beginning in a container moRows. When the user now goes back
        ' to step 3, these three rows are restored from scratch from the data acquisition row.

        ' remove possibly changed rows
        DataBlock.Rows.Remove(xtbl.KV.Table)
        ' The rows are removed first so that the Add calls below never hit an existing key.
        DataBlock.Rows.Remove(xtbl.ZK.Table)
        DataBlock.Rows.Remove(xtbl.AD.Table)

        ' Without moRows (manual mode), the three rows stay removed and nothing is restored.
        If moRows IsNot Nothing Then

            ' restore rows from data acquisition rows
            If moRows.ContainsKey(xtbl.KV.Table) Then
                ' CloneRowForAddNew is used so that the restored rows start again as new rows
                ' built from the import data, with no edits from step 4.
                DataBlock.Rows.Add(xtbl.KV.Table, moRows(xtbl.KV.Table).CloneRowForAddNew(DataBlock))
            End If
            If moRows.ContainsKey(xtbl.ZK.Table) Then
                DataBlock.Rows.Add(xtbl.ZK.Table, moRows(xtbl.ZK.Table).CloneRowForAddNew(DataBlock))
            End If
            ' The address row is only restored when new addresses are in use, matching the only
            ' setting in which step 4 uses it.
            If Settings.DBProps.UseNewAddresses.Value AndAlso moRows.ContainsKey(xtbl.AD.Table) Then
                DataBlock.Rows.Add(xtbl.AD.Table, moRows(xtbl.AD.Table).CloneRowForAddNew(DataBlock))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the step after the current page to a given status
    ''' </summary>
    ''' <param name="nStatus">The new status of the next step</param>
    ''' <remarks></remarks>
    Private Sub SetNextPageStatus(nStatus As ucBreadcrumb.enStatus)

        ' The next page is one past the panel currently selected in TabManager, not the page
        ' passed to Navigate, so this must run after the panel has changed.
        Dim nTabIndex = TabManager.GetSelectedIndex + 1

        If nTabIndex = Breadcrumbs.Count Then
            ' don't set a status in reviewing page
            Exit Sub
        End If

        Dim nTabID As enDataPages = Breadcrumbs(nTabIndex).Tag
        Breadcrumbs(nTabIndex).Status = nStatus
        ' The Next button simply mirrors whether the following page is enabled.
        TabManager.NextButtonEnabled = Not (nStatus = ucBreadcrumb.enStatus.enDisabled)

        ' Disabling also locks every page after it, compared by enum value. For example, an empty
        ' contract number on page 1 in manual mode disables page 3 and, through this loop, pages 4
        ' to 7.
        If nStatus = ucBreadcrumb.enStatus.enDisabled Then
            ' disable all pages after the current page
            For Each oBC As ucBreadcrumb In Breadcrumbs

                Dim nTabIDcurr As enDataPages = oBC.Tag
                If nTabIDcurr > nTabID Then

                    oBC.Status = ucBreadcrumb.enStatus.enDisabled
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Shows the mode, the contract and the customer in the status line
    ''' </summary>
    ''' <param name="n">The current page</param>
    ''' <remarks></remarks>
    Private Sub ShowStatus(n As enDataPages)

        Dim strStatus As String = ""

        ' Scan-before mode counts as the third mode; any other value leaves the mode part empty.
        Select Case Mode
            Case enDataMode.enManual
                strStatus = _T("manuelle Eingabe")
            Case enDataMode.enPreentered
                strStatus = _T("vorerfasste Daten")
            Case enDataMode.enScanBefore
                strStatus = _T("nur Scannen")
        End Select

        ' n > 1 means any page after the contract-number page, whose enum value is 1. Example:
        ' with contract "A1" and product "P" this appends " - Vertrag A1/P".
        If n > 1 AndAlso IsNotEmpty(mstrProduct) AndAlso IsNotEmpty(mstrContractNo) Then

            strStatus &= " - Vertrag " & mstrContractNo & "/" & mstrProduct
        End If

        ' The customer appears from step 4 onward, with "(neu)" added when a new customer is being
        ' created, for example " - Kunde K9(neu)".
        If n > enDataPages.en3SearchCustomer AndAlso IsValidIdentifier(mridCustomerID) Then

            strStatus &= " - Kunde " & mridCustomerID.Key & If(mbCreateNewCustomer, "(neu)", "")
        End If

        lblStatus.Text = strStatus


    End Sub

#Region "INIT"

#Region "Start screen page 1"

    ''' <summary>
    ''' Manual mode skips the scan-before page and the assignment page, so its last page is step 7.
    ''' </summary>
    Private Sub cmdModeManual_Click(sender As Object, e As EventArgs) Handles cmdModeManual.Click

        Pages.Clear()

        Mode = enDataMode.enManual

        Pages.AddRange({
                       enDataPages.en1ContractNo,
                       enDataPages.en3SearchCustomer,
                       enDataPages.en4EditCustomer,
                       enDataPages.en5EditContract,
                       enDataPages.en6EditBankAccount,
                       enDataPages.en7ScanLater
                       })
        InitPages()
    End Sub

    Private Sub cmdModePreentered_Click(sender As Object, e As EventArgs) Handles cmdModePreentered.Click

        Pages.Clear()

        Mode = enDataMode.enPreentered


        ' Only with central events does preentered mode get the assignment page 8; otherwise Tab7
        ' takes the last-tab style because it becomes the final page.
        If Settings.DBProps.UseCentralEvents.Value Then

            Pages.AddRange({
                           enDataPages.en1ContractNo,
                           enDataPages.en3SearchCustomer,
                           enDataPages.en4EditCustomer,
                           enDataPages.en5EditContract,
                           enDataPages.en6EditBankAccount,
                           enDataPages.en7ScanLater,
                           enDataPages.en8AssignDocuments
                           })

        Else

            Pages.AddRange({
                           enDataPages.en1ContractNo,
                           enDataPages.en3SearchCustomer,
                           enDataPages.en4EditCustomer,
                           enDataPages.en5EditContract,
                           enDataPages.en6EditBankAccount,
                           enDataPages.en7ScanLater
                           })

            ' move the 'Last' property to the last tab
            Tab7.Style = ucTabManager.enTabStyle.enLast
        End If

        InitPages()
    End Sub

    ''' <summary>
    ''' Scan-before mode has just two pages, so step 2 is the final page and its documents are the
    ''' only data saved on Done.
    ''' </summary>
    Private Sub cmdModeScanBefore_Click(sender As Object, e As EventArgs) Handles cmdModeScanBefore.Click

        Pages.Clear()

        Mode = enDataMode.enScanBefore
        Pages.AddRange({
                       enDataPages.en1ContractNo,
                       enDataPages.en2ScanBefore
                       })
        InitPages()
    End Sub

#End Region

    ''' <summary>
    ''' After clicking on one of the start buttons, this initializes 
    ''' the tab manager and creates the breadcrumbs
    ''' </summary>
    Public Sub InitPages()

        Dim i As Integer = 0

        ' Every enum page missing from Pages has its panel removed by the name "Tab" plus its
        ' number. For example, manual mode removes Tab2 and Tab8, which keeps panel indices
        ' aligned with the breadcrumbs.
        For Each oPage As enDataPages In System.Enum.GetValues(GetType(enDataPages)).Cast(Of enDataPages)().Except(Pages)

            TabManager.MainControl.Controls.Remove(TabManager.MainControl.Controls("Tab" & CInt(oPage).ToString))
        Next

        Breadcrumbs.Clear()

        TabManager.Visible = True

        For Each oPage As enDataPages In Pages

            Dim oBreadcrumb As New ucBreadcrumb
            oBreadcrumb.Parent = BreadCrumbPanel
            oBreadcrumb.Tag = oPage
            oBreadcrumb.Status = ucBreadcrumb.enStatus.enDisabled

            ' Only the first breadcrumb starts active; all later ones start disabled, and each
            ' page's validation or InitStep unlocks the one after it.
            If i = 0 Then
                oBreadcrumb.Status = ucBreadcrumb.enStatus.enActive
            Else
                oBreadcrumb.Status = ucBreadcrumb.enStatus.enDisabled
            End If

            oBreadcrumb.Number = Inc(i)
            oBreadcrumb.Text = GetDescription(oPage)
            ' Each breadcrumb raises BreadCrumb_Clicked, which in turn refuses to navigate while
            ' the breadcrumb is disabled.
            AddHandler oBreadcrumb.Click, AddressOf BreadCrumb_Clicked

            Breadcrumbs.Add(oBreadcrumb)

        Next

        TabManager.ShowPanel(0)

    End Sub

#End Region

    ''' <summary>
    ''' The scanned barcode goes through the same validation as typed input, and the wizard moves on
    ''' only when there is text; BeforeNavigate still blocks the move if validation disabled the
    ''' next page.
    ''' </summary>
    Private Sub cmdStartWebcam_Click(sender As Object, e As EventArgs) Handles cmdStartWebcam.Click

        Dim frm As New frmWebCam
        frm.ShowDialogWithPos(Me)

        txtNumber.Text = frm.Barcode

        txtNumber_Validate()

        If IsNotEmpty(txtNumber.Text) Then

            TabManager.ShowNextPanel()
        End If
    End Sub

    Private Sub txtNumber_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNumber.KeyDown

        ' When ENTER is pressed
        If e.KeyCode = Keys.Enter Then

            ' trigger validation
            txtNumber_Validate()
            ' Suppressing the key press keeps Enter from reaching the text box after validation
            ' has run.
            e.SuppressKeyPress = True

        ElseIf e.KeyCode = Keys.Escape Then

            ' Escape only clears the text; validation runs again when the box loses focus.
            txtNumber.Text = ""

        End If
    End Sub

    Private Sub txtNumber_LostFocus(sender As Object, e As EventArgs) Handles txtNumber.LostFocus

        txtNumber_Validate()
    End Sub

    Private Sub txtNumber_Validate()

        ' In preentered mode the custom-script validator is switched on only for this one Validate
        ' call, so txtNumber_ValidateControlData runs here, and afterwards the box goes back to
        ' enNone.
        If Mode = enDataMode.enPreentered Then

            ' In preentered mode, contract numbers will be stored like this:
            ' "contractid, productid", for example "EXON1234,00100"
            ' and the results come from the ajax autocompleter that saves the search key and the description
            ' so use no validator here
            txtNumber.ValidatorType = clControlValidatorType.enCustomScript
        End If

        txtNumber.Validate()

        If Mode = enDataMode.enPreentered Then

            txtNumber.ValidatorType = clControlValidatorType.enNone
        End If

    End Sub

    ''' <summary>
    ''' Checks, in order, for empty text, surrounding spaces, an unchanged number, invalid
    ''' characters and an existing contract, and then either accepts the number (manual mode) or
    ''' looks up preentered data. Every failure disables the next page.
    ''' </summary>
    Private Sub txtNumber_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtNumber.ValidateControlData

        Try
            If String.IsNullOrEmpty(txtNumber.Text) Then
                result.Message = _T("Bitte geben Sie eine Vertragsnummer ein oder Scannen Sie den Barcode.")
                result.Result = clControlValidatorResult.enValidationResult.enWarn
                SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)
                Exit Sub
            End If

            If txtNumber.Text <> txtNumber.Text.Trim() Then
                result.Message = _T("Bitte geben Sie keine Leerzeichen ein")
                result.Result = clControlValidatorResult.enValidationResult.enError
                SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)
                Exit Sub
            End If

            ' If the text already equals the accepted number, the result is left as it is; this
            ' also stops a second pass after the lookup below has rewritten txtNumber with the
            ' contract key.
            If MakeText(mstrContractNo) = MakeText(txtNumber.Text) Then

                ' Validate was called multiple times, and deepest eventhandler called before lower ones
                Exit Sub
            End If

            ' Allowed characters here: all characters allowed by xtbl.VT.VT0000

            If If(Mode = enDataMode.enPreentered,
                  txtNumber.Text.Split({", "}, StringSplitOptions.None)(0),
                  txtNumber.Text) <>
                StripSpaces(StripChar(If(Mode = enDataMode.enPreentered,
                                         txtNumber.Text.Split({", "}, StringSplitOptions.None)(0),
                                         txtNumber.Text),
                                      "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-.#\@" &
                                      Settings.DBProps.AdditionalAllowedIDCharacters.Value, True)) Then

                result.Result = clControlValidatorResult.enValidationResult.enError
                result.Message = _T("Bitte verwenden Sie nur folgende Zeichen: Buchstaben (ohne Umlaute), Zahlen und ""_"" oder ""-""")
                SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)
                Exit Sub
            End If

            ' The full text, including any ", product" suffix in preentered mode, is checked
            ' against existing contracts.
            If CheckContractIDExists(DataBlock,
                                      txtNumber.Text) Then

                result.Message = _T("Die Vertragsnummer ist bereits vorhanden.")
                result.Result = clControlValidatorResult.enValidationResult.enError
                SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)
                Exit Sub

            Else
                ' Cleared before the lookup, so a lookup that finds nothing usable leaves no
                ' accepted contract number behind.
                mstrContractNo = ""
            End If

            ' Manual mode accepts the number here without any lookup.
            If Mode = enDataMode.enManual Then

                result.Message = ""
                result.Result = clControlValidatorResult.enValidationResult.enOK

                mstrContractNo = txtNumber.Text

                SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

            Else

                ' Search for provisionally entered contract, may switch to another product or tariff

                Dim oTable As DataTable = FindData(DataBlock,
                                                    txtNumber.Text)

                If oTable IsNot Nothing Then

                    Dim oDataDuplicate As DataTable = GetData(DataBlock,
                                                               moRights,
                                                               oTable)

                    ' When GetData returns nothing usable, the handler exits without touching
                    ' result or the page status.
                    If oDataDuplicate Is Nothing OrElse oDataDuplicate.Rows.Count = 0 Then

                        Exit Sub
                    End If

                    Dim oColumnList As Dictionary(Of String, String) = New Dictionary(Of String, String)

                    If oColumnList.Count = 0 Then

                        oColumnList = clImport.AutoAssignColumns(DataBlock,
                                                                  oDataDuplicate)
                    End If

                    ' Only the first matching row is imported, even when FindData returned
                    ' several.
                    Dim row As DataRow = oDataDuplicate.Rows.Item(0)

                    ' save data in case the user switch to other tabs afterwards
                    moRows = New clImport.clImportRowContainer(DataBlock,
                                                                moRights,
                                                                oColumnList,
                                                                Nothing,
                                                                True,
                                                                row)
                    ' The unmodified address row is kept because SelectSearchResult may later
                    ' replace the AD entry in moRows with a searched address.
                    If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.AD.Table) Then moOriginalNewAddressRow = moRows(xtbl.AD.Table)

                    ' switch to the given product, and possibly to the tariff
                    If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.VT.Table) Then

                        Dim oVT As clRowData = moRows(xtbl.VT.Table)

                        ' In preentered mode the product and tariff come straight from the
                        ' imported row; in scan-before mode the product tree is moved instead, to
                        ' a tariff when field 20629 has a value and otherwise to the product.
                        If Mode = enDataMode.enPreentered Then

                            mstrProduct = oVT.Owner

                            If oVT.Fields.Contains(FieldMap("20629")) Then

                                mstrTarif = oVT.FieldData("20629").ValueStringNullable
                            Else

                                mstrTarif = Nothing

                            End If

                        Else

                            If IsNotEmpty(oVT.FieldData("20629").ValueStringNullable) Then

                                FilterTreeProduct.SelectItem(New clRowIdentifier(oVT.FieldData("20629").ValueStringNullable,
                                                                                  oVT.Owner,
                                                                                  xtbl.TF.Table),
                                                              True,
                                                              True,
                                                              False)
                            Else

                                FilterTreeProduct.SelectItem(New clRowIdentifier(oVT.Owner,
                                                                                  oVT.Owner,
                                                                                  xtbl.PR.Table),
                                                              True,
                                                              True,
                                                              False)


                            End If
                        End If

                        ' gather contract number
                        mstrContractNo = oVT.Key
                        ' Replacing the text with the plain contract key makes later validations
                        ' stop early at the unchanged-number check.
                        txtNumber.Text = oVT.Key

                        ' The key from the imported row is checked again, because it can differ
                        ' from what was typed, for example "AB-12, 00100" versus the stored
                        ' contract key.
                        If CheckContractIDExists(DataBlock,
                                                  oVT.Key) Then

                            result.Message = _T("Der Vertrag wurde schon erfasst.")
                            result.Result = clControlValidatorResult.enValidationResult.enError
                            SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)

                        Else

                            result.Message = ""
                            result.Result = clControlValidatorResult.enValidationResult.enOK

                            SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

                        End If

                    Else

                        ' Data was found but has no contract row, so the wizard cannot continue to
                        ' the customer pages.
                        result.Message = _T("Die vorerfassten Daten sind vorhanden, enthalten aber keine Vertragsdaten.")
                        result.Result = clControlValidatorResult.enValidationResult.enError
                        SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)

                    End If

                    ' This copy runs whatever the outcome of the contract checks above, putting
                    ' every imported row into the DataBlock as a clone marked for adding.
                    For Each oRowData As KeyValuePair(Of TableMap.Entry, clRowData) In moRows

                        'save data gathered from data acquisition script to the real DataBlock
                        DataBlock.Rows.AddOrSet(oRowData.Key, oRowData.Value.Clone())
                        DataBlock.GetRow(oRowData.Key).Status = clRowData.enRowStatus.enPreparedForAdding

                    Next

                ElseIf Mode <> enDataMode.enPreentered Then

                    result.Message = ""
                    result.Result = clControlValidatorResult.enValidationResult.enOK

                    ' save adding -new contract number
                    mstrContractNo = txtNumber.Text

                    SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

                End If
            End If

        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so the validation result keeps
            ' whatever it held before the exception.
            ShowError(Me, ex, _T("Fehler in Schnellerfassung beim Datenimport"))
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilding the tree with or without old products also resets its selection, and the default
    ''' key of the newly selected product replaces the number.
    ''' </summary>
    Private Sub checkOldProducts_CheckedChanged(sender As Object, e As EventArgs) Handles checkOldProducts.CheckedChanged

        If InitTree() Then

            txtNumber.Text = GetDefaultKey_T20(FilterTreeProduct.SelectedItem.Owner)
        End If
    End Sub

    Private Sub FilterTreeProduct_ItemSelected(Sender As ucFilterTree, e As clRowIdentifier, bFinalUpdate As Boolean) Handles FilterTreeProduct.ItemSelected

        ' save default key as copy
        mstrDefaultKey = GetDefaultKey_T20(FilterTreeProduct.SelectedItem.Owner)

        If Not String.IsNullOrEmpty(mstrDefaultKey) Then txtNumber.Text = mstrDefaultKey

        mstrProduct = FilterTreeProduct.SelectedItem.Owner
        ' Only items from table "29" are tariffs. Selecting a tariff with key T1 under owner P1
        ' gives product P1 and tariff T1, while selecting a product from table "21" gives a
        ' product and a Nothing tariff.
        mstrTarif = If(FilterTreeProduct.SelectedItem.TableID = "29",
                       FilterTreeProduct.SelectedItem.Key,
                       Nothing)

        ' Validation runs immediately, so picking a product with a default key can unlock the next
        ' page without any typing.
        txtNumber.Validate()

    End Sub

#Region "Init pages"

    Private Function GetDefaultKey_T20(strCategory As String) As String

        Return DataBlock.GetDefaultKey("20", strCategory)

    End Function

    ''' <summary>
    ''' Import rights are rebuilt on every entry to step 1, so moRights always holds exactly the
    ''' tables listed in arrPossibleTables.
    ''' </summary>
    Private Sub InitStep1()

        moRights.Clear()
        For Each strTable In arrPossibleTables

            moRights.Add(TableMap(strTable), New clImport.clImportRights(True, True))

        Next
        If Mode = enDataMode.enPreentered Then

            ' Preentered mode offers the open preentered numbers as autocomplete instead of
            ' relying on a permanent validator.
            LoadAutocompleteList(DataBlock, txtNumber)
        Else

            txtNumber.ValidatorType = clControlValidatorType.enCustomScript

        End If
        InitTree()
    End Sub

    ''' <summary>
    ''' Returns True when a tree item ended up selected, or always True in preentered mode, where
    ''' the product panel is collapsed and no tree is built.
    ''' </summary>
    Private Function InitTree() As Boolean

        SplitContainerTab1.Panel1Collapsed = Mode = enDataMode.enPreentered
        Dim bResult As Boolean

        If Not SplitContainerTab1.Panel1Collapsed Then

            Dim static_filter_21 As String = RightsManager.GetFilterCondition("21")
            Dim static_filter_29 As String = ""
            ' Unless old products are shown, a filter on 21824 is appended to the rights filter,
            ' joined with "&" only when a rights filter already exists, and tariffs get their own
            ' static filter.
            If Not checkOldProducts.Checked Then

                'R260 is "old product"
                static_filter_21 += IIf(IsNotEmpty(static_filter_21), "&", Nothing) &
                               "21824,0"
                static_filter_29 = "29000,NULL|29805,0"
            End If

            Dim level_21 As New ucDataExplorer.TabLevel With
            {
                .Table = "21",
                .Fields = {"21000", "21001"},
                .StaticFilter = static_filter_21
            }

            Dim level_29 As New ucDataExplorer.TabLevel With
            {
                .Table = "29",
                .Fields = {"29000", "29800"},
                .StaticFilter = static_filter_29
            }

            FilterTreeProduct.InitTree({level_21,
                                          level_29},
                                         Nothing,
                                         Nothing,
                                         True)

            ' Passing Nothing as the item lets the tree choose its own selection after every
            ' rebuild.
            FilterTreeProduct.SelectItem(Nothing,
                                           True,
                                           True,
                                           False)

            bResult = (FilterTreeProduct.SelectedItem IsNot Nothing)
        Else

            bResult = True

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' The document form is filled once, with the contract number and product known on first entry;
    ''' later entries only unlock the next page.
    ''' </summary>
    Private Sub InitStep2()

        If moCFDocs1 Is Nothing Then

            moCFDocs1 = New ucCustomForm(DataBlock)
            moCFDocs1.LoadXML(GetCustomForm(DataBlock, "Schnellerfassung_Dokumente"))
            moCFDocs1.Parent = Tab2
            moCFDocs1.Dock = DockStyle.Fill
            moCFDocs1.ShowLogButton = False

            moCFDocs1.Fill(clDataBlock.enFillMode.enFillAll, New clRowIdentifier(mstrContractNo, mstrProduct, xtbl.VT.Table), Nothing)
        End If

        SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)
    End Sub

    Private moSearchDialog As ucSearchDialog
    ''' <summary>
    ''' The customer used from step 4 onward; it is set by the search selection when new addresses
    ''' are off, and by the group checkboxes and TransitionFromStep3ToStep4 otherwise.
    ''' </summary>
    Private mridCustomerID As clRowIdentifier

    Private Sub InitStep3()

        ' The search dialog is built only once; later entries keep its current search state and
        ' selection.
        If moSearchDialog IsNot Nothing Then Exit Sub

        ' With new addresses enabled, the search form name gets the suffix "Adressen".
        moSearchDialog = New ucSearchDialog(DataBlock,
                                             xtbl.AD.Table,
                                             "Schnellerfassung_SuchDialog" & If(Settings.DBProps.UseNewAddresses.Value, "Adressen", ""),
                                             False)
        moSearchDialog.ShowFields(True)
        AddHandler moSearchDialog.ItemClicked, AddressOf SeachItem_Clicked
        AddHandler moSearchDialog.ItemDoubleClicked, AddressOf SeachItem_DoubleClicked

        PanelSearchPerson.Controls.Add(moSearchDialog)
        moSearchDialog.Dock = DockStyle.Fill

        ' An imported customer row is preferred; otherwise, once a customer is already chosen,
        ' PrepareAddnew prepares a row for that identifier.
        If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.KU.Table) Then 'new

            DataBlock.Rows.AddOrSet(xtbl.KU.Table, moRows(xtbl.KU.Table).Clone)
            DataBlock.GetRow(xtbl.KU.Table).Status = clRowData.enRowStatus.enPreparedForAdding

        ElseIf Not mridCustomerID Is Nothing Then

            DataBlock.GetDataEngine().PrepareAddnew(DataBlock, mridCustomerID, Nothing)
        End If

        moSearchDialog.Fill(clDataBlock.enFillMode.enFillAll, mridCustomerID)

    End Sub

    Private Sub SeachItem_Clicked(oRI As clRowIdentifier)

        SelectSearchResult(oRI)

    End Sub

    ''' <summary>
    ''' With new addresses, a hit from table "B0" is an address: it replaces the address row in
    ''' moRows and the customer is taken from a secondary "10" selection or looked up through field
    ''' 106B0. Any other hit is used directly as the customer.
    ''' </summary>
    Private Sub SelectSearchResult(oRI As clRowIdentifier)

        If Settings.DBProps.UseNewAddresses.Value AndAlso oRI.TableID = "B0" Then

            mriSearchSelectedAddressId = oRI

            ' always use B0 from search results
            If moRows IsNot Nothing Then

                ' The searched address row itself goes into moRows; GroupNewCustomer_Checked can
                ' put the original imported address back from moOriginalNewAddressRow.
                moRows.AddOrSet(xtbl.AD.Table, DataBlock.GetRow(oRI))
            End If

            If moSearchDialog.SecondarySelection IsNot Nothing AndAlso
                moSearchDialog.SecondarySelection.TableID = "10" Then

                mriSearchSelectedCustomerId = moSearchDialog.SecondarySelection
            Else

                'take the customer number of the found address
                mriSearchSelectedCustomerId = New clRowIdentifier(MakeText(DataBlock.GetDom("10000",
                                                                                             enDOMFunction.DOMFirst,
                                                                                             "106B0," + oRI.Key)),
                                                                   xtbl.KU.Table)
            End If
            CustomerChanged()

        Else

            '** modus ohne xtbl.AD
            'only one Rowidentifier: use always as customer selection 
            mridCustomerID = oRI
            mriSearchSelectedCustomerId = oRI
            CustomerChanged()
        End If

    End Sub

    ''' <summary>
    ''' A double click both selects the hit and moves to the next page, and BeforeNavigate still
    ''' applies.
    ''' </summary>
    Private Sub SeachItem_DoubleClicked(oRI As clRowIdentifier)

        SelectSearchResult(oRI)

        'move selected page to the next page
        TabManager.ShowNextPanel()
    End Sub

    Private mriSearchSelectedCustomerId As clRowIdentifier
    Private mriSearchSelectedAddressId As clRowIdentifier
    ''' <summary>
    ''' True when step 4 must create a new customer row instead of loading an existing one;
    ''' ShowStatus then adds "(neu)".
    ''' </summary>
    Private mbCreateNewCustomer As Boolean = False

    ''' <summary>
    ''' Updates the label of the existing-person option and unlocks step 4 when either a customer or
    ''' an address is selected, and disables it otherwise.
    ''' </summary>
    Private Sub CustomerChanged()

        If IsValidIdentifier(mriSearchSelectedCustomerId) Then

            GroupExistingPerson.Text = _T("Bestehenden Kunde übernehmen")

            ' The customer row is queried under the default owner of xtbl.KU, and field 10930 is
            ' appended to the label.
            Dim Row = DataBlock.QueryRow(New clRowIdentifier(mriSearchSelectedCustomerId.Key,
                                                              xtbl.KU.Table.DefaultOwner,
                                                              xtbl.KU.Table), True)
            GroupExistingPerson.Text &= " - " & mriSearchSelectedCustomerId.Key & " " & Row.FieldData("10930").ValueString

            SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

        ElseIf IsValidIdentifier(mriSearchSelectedAddressId) Then

            Dim Row = DataBlock.QueryRow(mriSearchSelectedAddressId, True)

            ' The label names the secondary selection when there is one, and otherwise the address
            ' itself, together with field B0930 of the address row.
            Dim oRI = moSearchDialog.SecondarySelection
            If oRI Is Nothing Then oRI = mriSearchSelectedAddressId

            GroupExistingPerson.Text = _TF("Neuen Kunden erzeugen aus {0} {1} {2}",
                                            oRI.Table.FriendlyName,
                                            oRI.Key,
                                            Row.FieldData("B0930").ValueString)
            SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

        Else

            SetNextPageStatus(ucBreadcrumb.enStatus.enDisabled)

        End If

        ' Any change of selection forces InitStep4 to rebuild the customer data on the next entry.
        mbStep4Initial = True

    End Sub

    ''' <summary>
    ''' The two group checkboxes act as a pair. Unchecking this one checks the other, and when this
    ''' one is checked the other is cleared; the other handler then sees this box already checked
    ''' and does not loop back.
    ''' </summary>
    Private Sub GroupExistingPerson_Checked(sender As Object, e As EventArgs) Handles GroupExistingPerson.CheckedChanged

        If Not Initialized Then Exit Sub

        If GroupExistingPerson.Checked = True Then

            If GroupNewCustomer.Checked = True Then GroupNewCustomer.Checked = False

            mbCreateNewCustomer = False

            ' Choosing the existing person adopts the searched customer as the wizard's customer.
            mridCustomerID = mriSearchSelectedCustomerId
            CustomerChanged()

        Else

            If GroupNewCustomer.Checked = False Then GroupNewCustomer.Checked = True

        End If

    End Sub

    ''' <summary>
    ''' Choosing a new customer puts the original imported address back into moRows, resets the
    ''' bank-account and address rows, and takes a fresh key from GetDefaultKey("10").
    ''' </summary>
    Private Sub GroupNewCustomer_Checked(sender As Object, e As EventArgs) Handles GroupNewCustomer.CheckedChanged
        If Not Initialized Then Exit Sub

        If GroupNewCustomer.Checked = True Then

            If GroupExistingPerson.Checked = True Then GroupExistingPerson.Checked = False

            If moOriginalNewAddressRow IsNot Nothing Then

                moRows(xtbl.AD.Table) = moOriginalNewAddressRow
            End If

            ResetDataBlockOnPersonChanged()

            mbCreateNewCustomer = True
            mridCustomerID = New clRowIdentifier(DataBlock.GetDefaultKey("10"),
                                                  xtbl.KU.Table)

            CustomerChanged()

            ' Without a default customer key the next page stays disabled, overriding the normal
            ' status that CustomerChanged may have set.
            SetNextPageStatus(If(String.IsNullOrEmpty(mridCustomerID.Key),
                                 ucBreadcrumb.enStatus.enDisabled,
                                 ucBreadcrumb.enStatus.enNormal))
        Else

            If GroupExistingPerson.Checked = False Then GroupExistingPerson.Checked = True

        End If
    End Sub

    ''' <summary>
    ''' Decides what step 4 works on: a new customer when that option is checked; a new customer
    ''' built from a searched address when only an address but no customer was found; and the
    ''' searched customer otherwise.
    ''' </summary>
    Private Sub TransitionFromStep3ToStep4()
        If GroupNewCustomer.Checked = True Then

            mbCreateNewCustomer = True
            mridCustomerID = New clRowIdentifier(DataBlock.GetDefaultKey("10"), xtbl.KU.Table)

        Else

            If Settings.DBProps.UseNewAddresses.Value AndAlso
                Not IsValidIdentifier(mriSearchSelectedCustomerId) AndAlso
                IsValidIdentifier(mriSearchSelectedAddressId) Then

                mbCreateNewCustomer = True
                mridCustomerID = New clRowIdentifier(DataBlock.GetDefaultKey("10"), xtbl.KU.Table)

                ' The searched address row gets its own key in field 106B0 before the new customer
                ' is created.
                DataBlock.GetRow(mriSearchSelectedAddressId).SetFieldData("106B0", mriSearchSelectedAddressId.Key)
            Else

                mridCustomerID = mriSearchSelectedCustomerId
                mbCreateNewCustomer = False

            End If
        End If

    End Sub

    Private moCFCustomer As ucCustomForm
    ''' <summary>
    ''' True forces InitStep4 to rebuild the customer rows and refill its form; it is cleared when
    ''' the rebuild starts and set again by CustomerChanged or by discarding on the way back to step
    ''' 3.
    ''' </summary>
    Private mbStep4Initial As Boolean = True

    Private Sub InitStep4()

        ' Without an accepted contract number the customer page is not built at all.
        If IsEmpty(mstrContractNo) Then

            ShowError(_T("frmNewData: Unerwarteter Fehler: Die Vertragsnummer ist leer."))
            Exit Sub
        End If

        If moCFCustomer Is Nothing Then

            moCFCustomer = New ucCustomForm(DataBlock)
            Dim strCustomForm = "Schnellerfassung_Kunde" &
                If(Settings.DBProps.UseNewAddresses.Value, "Adressen", "")
            moCFCustomer.LoadXML(GetCustomForm(DataBlock, strCustomForm))
            moCFCustomer.Parent = Tab4
            moCFCustomer.Dock = DockStyle.Fill
            moCFCustomer.AutoScroll = True
            moCFCustomer.ShowLogButton = False

        End If

        Dim oRINew As clRowIdentifier = mridCustomerID

        ' The page is also rebuilt when the customer row in the DataBlock has a different key from
        ' mridCustomerID, for example after switching between new and existing customer.
        If mbStep4Initial OrElse DataBlock.GetRow(xtbl.KU.Table).Key <> oRINew.Key Then

            mbStep4Initial = False

            If mbCreateNewCustomer Then

                ' A new customer starts from the imported customer row when there is one, and
                ' otherwise from PrepareAddnew; in both cases key and owner are then forced to
                ' mridCustomerID.
                If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.KU.Table) Then

                    DataBlock.Rows.AddOrSet(xtbl.KU.Table, moRows(xtbl.KU.Table).Clone)
                    DataBlock.Rows(xtbl.KU.Table).Status = clRowData.enRowStatus.enPreparedForAdding
                Else

                    DataBlock.Rows.AddOrSet(xtbl.KU.Table, DataBlock.GetDataEngine.PrepareAddnew(DataBlock,
                                                                                                  oRINew,
                                                                                                  Nothing))

                End If
                DataBlock.Rows(xtbl.KU.Table).Key = oRINew.Key
                DataBlock.Rows(xtbl.KU.Table).Owner = oRINew.Owner

                DataBlock.SetFieldData("10000", oRINew.Key)
                DataBlock.SetFieldData("10999", oRINew.Owner)

                If Settings.DBProps.UseNewAddresses.Value Then

                    If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.AD.Table) Then

                        DataBlock.Rows.AddOrSet(xtbl.AD.Table, moRows(xtbl.AD.Table).Clone)
                        DataBlock.Rows(xtbl.AD.Table).Status = clRowData.enRowStatus.enPreparedForAdding

                    Else

                        DataBlock.GetDataEngine.PrepareAddnew(DataBlock,
                                                               oRINew,
                                                               Nothing)
                    End If

                    ' An address without a key B0000 gets an auto-counter key and the default
                    ' address owner.
                    If IsEmpty(DataBlock("B0000").ValueStringNullable) Then

                        DataBlock.Rows(xtbl.AD.Table).SetAutoCounterKey(xtbl.AD.Table, DataBlock)
                        DataBlock.SetFieldData("B0999", xtbl.AD.Table.DefaultOwner)
                    End If

                    ' The address is linked to the customer through 106B0 when that field is
                    ' empty, and fields B0892 and B0891 get defaults only when they are still
                    ' Nothing.
                    If IsEmpty(DataBlock("106B0").ValueStringNullable) Then DataBlock.SetFieldData("106B0", DataBlock("B0000").ValueStringNullable)
                    If DataBlock("B0892").Value Is Nothing Then DataBlock.SetFieldData("B0892", -1)
                    If DataBlock("B0891").Value Is Nothing Then DataBlock.SetFieldData("B0891", clAddress.enAddressType.enPerson)
                End If

            Else

                ' Existing customers are read-only, just make sure they are found in the datablock
                Dim row = DataBlock.GetRow(oRINew, True, False)

                If Settings.DBProps.UseNewAddresses.Value Then

                    DataBlock.SetUniqueID(New clRowIdentifier(row.FieldData("106B0").ValueString,
                                                               row.Owner,
                                                               "B0"))
                End If
            End If

            ' An existing bank-account row is linked to the address key B0000 through B26B0; with
            ' new addresses the old customer link B2610 is cleared first.
            If DataBlock.Rows.ContainsKey(xtbl.KV.Table) Then

                If Settings.DBProps.UseNewAddresses.Value Then

                    DataBlock.SetFieldData("B2610", Nothing)
                End If

                If DataBlock("B0000").Value IsNot Nothing Then

                    DataBlock.SetFieldData("B26B0",
                                           DataBlock("B0000").Value)
                End If

            End If

            moCFCustomer.Fill(clDataBlock.enFillMode.enFillAll,
                                oRINew,
                                Nothing)
        End If

        SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

    End Sub

    Private moCFContract As ucCustomForm
    ''' <summary>
    ''' True until step 5 has been built once; after that the contract rows are rebuilt only when
    ''' the contract key or owner changes.
    ''' </summary>
    Private mbInitialStep5 As Boolean = True
    ''' <summary>
    ''' Bank-account key set only when new addresses are off; TabManager_Done uses whether it is
    ''' empty to choose how the account is saved.
    ''' </summary>
    Private mstrKVID As String
    Private Sub InitStep5()
        Dim oRI As clRowIdentifier
        If moCFContract Is Nothing Then
            moCFContract = New ucCustomForm(DataBlock)
            moCFContract.LoadXML(GetCustomForm(DataBlock, "Schnellerfassung_Vertrag"))
            moCFContract.Parent = Tab5
            moCFContract.Dock = DockStyle.Fill
            moCFContract.ShowLogButton = False
        End If

        ' With new addresses, the last "B2" row gathered from the customer form's multi-row
        ' controls becomes the bank-account row; when there is none, the row is left as it is.
        If Settings.DBProps.UseNewAddresses.Value Then

            'if the customer does not yet have a xtbl.KV0 row, then select one of the customer's zahlungskonten.

            Dim en = New List(Of clRowData)
            clDataBlock.GatherMultiRowControlsRows(moCFCustomer.Controls, en)

            'move the newest xtbl.KV0 account to the real datablock
            Dim ko As clRowData = en.Where(Function(x) x.TableID = "B2").LastOrDefault

            If ko IsNot Nothing Then DataBlock.Rows.AddOrSet(xtbl.KV.Table, ko)
        End If

        oRI = New clRowIdentifier(mstrContractNo, mstrProduct, xtbl.VT.Table)


        If mbInitialStep5 OrElse DataBlock.GetRow(xtbl.VT.Table).Key <> oRI.Key OrElse DataBlock.GetRow(xtbl.VT.Table).Owner <> oRI.Owner Then
            mbInitialStep5 = False
            ' Customer data, and with new addresses the address data, is gathered from the step 4
            ' form before the contract rows are rebuilt, so edits there are stored in the
            ' DataBlock first.
            DataBlock.GatherControlDataForUpdate(moCFCustomer.Controls, xtbl.KU.Table.TableID, False, False, False, Nothing)
            If Settings.DBProps.UseNewAddresses.Value Then
                If moCFCustomer.Controls.Count > 0 AndAlso TypeOf moCFCustomer.Controls.Item(0) Is ucAddress Then
                    DataBlock.GatherControlDataForUpdate(moCFCustomer.Controls.Item(0).Controls, xtbl.AD.Table.TableID, False, False, False, Nothing)
                End If
            End If
            ' The contract starts from the imported contract row when there is one and otherwise
            ' from PrepareAddnew; key and owner are then forced to the accepted number and
            ' product.
            If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.VT.Table) Then
                DataBlock.Rows.AddOrSet(xtbl.VT.Table, moRows(xtbl.VT.Table).Clone)
                DataBlock.Rows(xtbl.VT.Table).Status = clRowData.enRowStatus.enPreparedForAdding
            Else
                DataBlock.GetDataEngine.PrepareAddnew(DataBlock, oRI, Nothing)
            End If

            DataBlock.Rows(xtbl.VT.Table).Key = oRI.Key
            DataBlock.Rows(xtbl.VT.Table).Owner = oRI.Owner

            DataBlock.SetFieldData("20000", oRI.Key)
            DataBlock.SetFieldData("20999", oRI.Owner)
            ' Field 20003 receives the same owner value as 20999.
            DataBlock.SetFieldData("20003", oRI.Owner)
            DataBlock.SetFieldData("20629", mstrTarif)

            ' set the responsible customer
            DataBlock.SetFieldData("20610", mridCustomerID.Key)

            moCFContract.Fill(clDataBlock.enFillMode.enFillAll, oRI, Nothing)
        End If

        SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)
    End Sub

    Private moCFAccount As ucCustomForm
    Private Sub InitStep6()

        If moCFAccount Is Nothing Then

            moCFAccount = New ucCustomForm(DataBlock)
            Dim strCustomerForm = If(Settings.DBProps.UseNewAddresses.Value,
                                     "Schnellerfassung_Zweckkontoverbindung",
                                     "Schnellerfassung_Kontoverbindung")
            moCFAccount.LoadXML(GetCustomForm(DataBlock, strCustomerForm))
            moCFAccount.Parent = Tab6
            moCFAccount.Dock = DockStyle.Fill
            moCFAccount.ShowLogButton = False
        End If

        If Settings.DBProps.UseNewAddresses.Value Then

            ' With new addresses, a fresh xtbl.ZK row is built from the bank-account and contract
            ' fields only when none exists yet and a non-empty bank-account row is present; fields
            ' B2801 to B2805 are copied into 19501 to 19505.
            If DataBlock.GetRow(xtbl.ZK.Table).IsEmpty AndAlso
                DataBlock.Rows.ContainsKey(xtbl.KV.Table) AndAlso
                Not DataBlock.Rows(xtbl.KV.Table).IsEmpty Then

                With DataBlock.Rows(xtbl.ZK.Table)

                    .Status = clRowData.enRowStatus.enPreparedForAdding
                    .SetAutoCounterKey(xtbl.ZK.Table, DataBlock)

                    .SetFieldData("19999", DataBlock("10999").Value, False)
                    .SetFieldData("19720", DataBlock("20003").Value, False)
                    .SetFieldData("19620", DataBlock("20000").Value, False)
                    .SetFieldData("196B2", DataBlock("B2000").Value, False)

                    .SetFieldData("19501", DataBlock("B2801").Value, False)
                    .SetFieldData("19502", DataBlock("B2802").Value, False)
                    .SetFieldData("19503", DataBlock("B2803").Value, False)
                    .SetFieldData("19505", DataBlock("B2805").Value, False)
                    .SetFieldData("19806", Date.Today, False)

                End With
            End If

            ' The customer key 19610 is rewritten on every entry while the row is still being
            ' added, so a later change of customer reaches it.
            If DataBlock.Rows.ContainsKey(xtbl.ZK.Table) AndAlso
                DataBlock.Rows(xtbl.ZK.Table).Status = clRowData.enRowStatus.enPreparedForAdding AndAlso
                Not DataBlock.Rows(xtbl.ZK.Table).IsEmpty Then

                DataBlock.Rows(xtbl.ZK.Table).SetFieldData("19610", DataBlock("10000").Value, False)
            End If

            ' The account form is filled for the customer key under the owner of the contract
            ' form's fill base.
            moCFAccount.Fill(clDataBlock.enFillMode.enFillAll, New clRowIdentifier(mridCustomerID.Key,
                                                                                    moCFContract.FillBase.Owner,
                                                                                    xtbl.BN.Table), Nothing)
        Else

            ' When new addresses are off, the imported bank-account row is reused and takes a new
            ' counter value only when it has no key; otherwise a new row is prepared under a new
            ' counter value.
            If moRows IsNot Nothing AndAlso moRows.ContainsKey(xtbl.KV.Table) Then

                'use the KV0 row gathered in step 1

                DataBlock.Rows.AddOrSet(xtbl.KV.Table, moRows(xtbl.KV.Table).Clone)
                DataBlock.Rows(xtbl.KV.Table).Status = clRowData.enRowStatus.enPreparedForAdding

                mstrKVID = DataBlock.Rows(xtbl.KV.Table).Key

                If String.IsNullOrEmpty(mstrKVID) Then mstrKVID = DataBlock.GetDataEngine.CounterValue(DataBlock, "B2")

            Else

                mstrKVID = DataBlock.GetDataEngine.CounterValue(DataBlock, "B2")
                DataBlock.GetDataEngine.PrepareAddnew(DataBlock, New clRowIdentifier(mstrKVID, xtbl.KV.Table.DefaultOwner, xtbl.KV.Table), Nothing)
            End If

            moCFAccount.Fill(clDataBlock.enFillMode.enFillAll, New clRowIdentifier(mstrKVID,
                                                                                    xtbl.KV.Table.DefaultOwner,
                                                                                    xtbl.KV.Table), Nothing)

        End If

        SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)

    End Sub

    Private moCFDocs2 As ucCustomForm
    Private Sub InitStep7()

        If moCFDocs2 Is Nothing Then

            moCFDocs2 = New ucCustomForm(DataBlock)
            moCFDocs2.LoadXML(GetCustomForm(DataBlock, "Schnellerfassung_Dokumente"))
            moCFDocs2.Parent = Tab7
            moCFDocs2.Dock = DockStyle.Fill
            moCFDocs2.ShowLogButton = False
            moCFDocs2.Fill(clDataBlock.enFillMode.enFillAll, New clRowIdentifier(mstrContractNo, mstrProduct, xtbl.VT.Table), Nothing)
        End If

        ' Only the central-events variant of preentered mode has a page after step 7; in the other
        ' modes SetNextPageStatus would exit anyway because step 7 is the last page.
        If Mode = enDataMode.enPreentered AndAlso
            Settings.DBProps.UseCentralEvents.Value Then

            SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)
        End If

    End Sub

    Private moCFAssignDocs As ucCustomForm
    Private Sub InitStep8()

        If moCFAssignDocs Is Nothing Then

            moCFAssignDocs = New ucCustomForm(DataBlock)
            moCFAssignDocs.LoadXML(GetCustomForm(DataBlock, "Schnellerfassung_DokumentZuweisung"))
            moCFAssignDocs.Parent = Tab8
            moCFAssignDocs.Dock = DockStyle.Fill
            moCFAssignDocs.ShowLogButton = False

            ' The assignment form is filled for the identifier of the DataBlock's xtbl.FE row,
            ' which GetData may have set through SetUniqueID.
            moCFAssignDocs.Fill(clDataBlock.enFillMode.enFillAll, DataBlock.GetRow(xtbl.FE.Table).Identifier, Nothing)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Walks the pages in breadcrumb order and saves or notifies each page's form, so the customer
    ''' is saved before the account and the contract that refer to it. Any exception leaves the
    ''' dialog open.
    ''' </summary>
    Private Sub TabManager_Done() Handles TabManager.Done

        Try
            For i As Integer = 0 To TabManager.PanelCount - 1

                Select Case CType(Breadcrumbs(i).Tag, enDataPages)

                    ' The contract-number page shares the scan-before branch, so it also notifies
                    ' moCFDocs1 when that form exists.
                    Case enDataPages.en1ContractNo
                    Case enDataPages.en2ScanBefore

                        If moCFDocs1 IsNot Nothing Then

                            moCFDocs1.NotifySave()
                        End If

#Region "step4"
                    Case enDataPages.en4EditCustomer

                        If moCFCustomer IsNot Nothing Then

                            moCFCustomer.NotifySave()
                            DataBlock.SaveForms(New ucCustomForm() {moCFCustomer}, mridCustomerID, Nothing, True, Nothing)
                            ' After saving, the customer identifier is registered as the
                            ' DataBlock's unique ID, which the later saves depend on for their
                            ' links.
                            DataBlock.SetUniqueID(mridCustomerID)
                        End If
                    Case enDataPages.en5EditContract

                        ' The account is saved here, before the contract, because the contract's
                        ' field 206B2 refers to mstrKVID; with a non-empty mstrKVID the account
                        ' form is saved under that key with a default link field.
                        If Pages.Contains(enDataPages.en6EditBankAccount) AndAlso
                        moCFAccount IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(mstrKVID) Then

                            Dim oDefaultData As List(Of clRowData.clFieldData) = New List(Of clRowData.clFieldData)

                            If Settings.DBProps.UseNewAddresses.Value Then

                                ' The account's default link is the address key with new addresses
                                ' and the customer key otherwise, matching the link InitStep4
                                ' sets.
                                oDefaultData.Add(New clRowData.clFieldData("B26B0", DataBlock.GetRow(xtbl.AD.Table).FieldData("B0000").ValueStringNullable))
                            Else
                                oDefaultData.Add(New clRowData.clFieldData("B2610", mridCustomerID.Key))
                            End If

                            moCFAccount.NotifySave()
                            DataBlock.SaveForms(New ucCustomForm() {moCFAccount},
                                                 New clRowIdentifier(mstrKVID, xtbl.KV.Table.DefaultOwner, xtbl.KV.Table),
                                                 oDefaultData,
                                                 False,
                                                 Nothing)

                        ElseIf Pages.Contains(enDataPages.en6EditBankAccount) AndAlso
                            moCFAccount IsNot Nothing Then

                            'there may be more than one bank account
                            If DataBlock.Rows.ContainsKey(xtbl.KV.Table) AndAlso
                                DataBlock.Rows(xtbl.KV.Table).Status = clRowData.enRowStatus.enPreparedForAdding Then

                                DataBlock.Rows(xtbl.KV.Table).Save(DataBlock, Nothing, Nothing)
                            End If

                            moCFAccount.NotifySave()

                            Dim oRowDatas As New List(Of clRowData)
                            clDataBlock.GatherMultiRowControlsRows(moCFAccount.Controls, oRowDatas)

                            For Each oRowData In oRowDatas

                                oRowData.SetFieldData("19610", DataBlock("10000").Value, False)
                                oRowData.SetFieldData("19999", DataBlock("10999").Value, False)
                            Next

                            DataBlock.GatherControlDataForUpdate(moCFAccount.Controls, "19", False, True, False, Nothing)
                        End If

                        If moCFContract IsNot Nothing Then

                            ' The contract is saved with defaults for customer, owners and
                            ' product, and gets the bank-account link only when mstrKVID is set.
                            Dim oDefaultData As List(Of clRowData.clFieldData) = New List(Of clRowData.clFieldData)
                            oDefaultData.Add(New clRowData.clFieldData("20610", mridCustomerID.Key))
                            oDefaultData.Add(New clRowData.clFieldData("20710", xtbl.KU.Table.DefaultOwner))
                            oDefaultData.Add(New clRowData.clFieldData("20750", xtbl.KU.Table.DefaultOwner))
                            oDefaultData.Add(New clRowData.clFieldData("20003", mstrProduct))
                            If Not String.IsNullOrEmpty(mstrKVID) Then

                                oDefaultData.Add(New clRowData.clFieldData("206B2", mstrKVID))
                            End If

                            moCFContract.NotifySave()

                            DataBlock.SaveForms(New ucCustomForm() {moCFContract},
                                                 New clRowIdentifier(mstrContractNo, mstrProduct, xtbl.VT.Table),
                                                 oDefaultData,
                                                 False,
                                                 Nothing)
                        End If
#End Region

                    Case enDataPages.en7ScanLater
                        If moCFDocs2 IsNot Nothing Then

                            moCFDocs2.NotifySave()
                        End If

                    Case enDataPages.en8AssignDocuments
                        If moCFAssignDocs IsNot Nothing Then

                            moCFAssignDocs.NotifySave()
                        End If

                End Select
            Next

            ' The result is set and the form closed only after every page has been saved without
            ' an exception.
            DialogResult = DialogResult.OK

            Me.Close()

        Catch ex As Exception
            ShowError(ex, _T("Bei der Speicherung der Daten ist ein Fehler aufgetreten."))

        End Try

    End Sub

    ''' <summary>
    ''' Fills the autocomplete with entries "C0806, C0802" taken from xtbl.FE rows whose C0804 lies
    ''' after today and whose C0806 is not empty; the ", " separator is the one that validation and
    ''' FindData split on.
    ''' </summary>
    Public Shared Sub LoadAutocompleteList(DataBlock As clDataBlock, txtVertragsnr As ucCustomFormTextBox)

        Dim ndxFE0806 = FieldMap("C0806")
        Dim ndxFE0000 = FieldMap("C0000")
        Dim ndxFE0802 = FieldMap("C0802")

        Dim suggestions As AutoCompleteStringCollection = New AutoCompleteStringCollection()

        txtVertragsnr.AutoCompleteSource = AutoCompleteSource.CustomSource
        ' The custom source is cleared before the query runs and assigned only once the collection
        ' is complete.
        txtVertragsnr.AutoCompleteCustomSource = Nothing


        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)

        With oSQL

            .From.Table = xtbl.FE.Table
            .Fields.Add(ndxFE0806)
            .Fields.Add(ndxFE0000)
            .Fields.Add(ndxFE0802)

            .Where.AddSimplePart(New clRowData.clFieldData("C0804", Date.Today),
                                  enClause_Operator.Clause_GreaterThan)

            .Where.AddSimplePart(New clRowData.clFieldData(ndxFE0806, String.Empty),
                                  enClause_Operator.Clause_NotEqual)

        End With

        For Each oRow In DataBlock.GetDataEngine.GetListNew(oSQL).Rows
            suggestions.Add(oRow.FieldData(ndxFE0806).ValueStringNullable & ", " &
                                oRow.FieldData(ndxFE0802).ValueStringNullable)
        Next

        txtVertragsnr.AutoCompleteCustomSource = suggestions
        txtVertragsnr.AutoCompleteMode = AutoCompleteMode.SuggestAppend

    End Sub

    ''' <summary>
    ''' Finds preentered rows with C0804 after today. "A, B" matches C0806 = A and C0802 = B; "C0"
    ''' plus a key matches C0000; text starting with "20" or plain text matches C0806. An optional
    ''' "+prefix" filters C0999 by its start.
    ''' </summary>
    Public Shared Function FindData(DataBlock As clDataBlock, strSearch As String) As DataTable

        Dim oTable As DataTable = Nothing

        ' Search for product-specific contract number first
        ' "contactnumber, product"

        If strSearch.Contains(",") Then

            ' Only the first two comma-separated parts are used, and each is trimmed.
            Dim strSearchArr() As String = strSearch.Split(","c)

            Using oSql As New clSQLQueryNew(enSqlFlags.None)

                oSql.From.Table = xtbl.FE.Table

                oSql.Fields.AddRange({"C0000", "C0802"})

                ' nothing beyond the current date

                oSql.Where.AddSimplePart(New clRowData.clFieldData("C0804", Date.Today),
                                          enClause_Operator.Clause_GreaterThan)

                oSql.Where.AddSimplePart(
                    New clRowData.clFieldData("C0806",
                                               strSearchArr(0).Trim))

                oSql.Where.AddSimplePart(
                    New clRowData.clFieldData("C0802",
                                               strSearchArr(1).Trim))

                oTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oSql.GetSQL, True, Nothing, -1)

            End Using

        Else

            If strSearch.StartsWith("C0") Then

                ' For "C0123+AB" the query uses C0000 = "123" with C0999 starting with "AB".
                Dim strSearchArr() As String = strSearch.Substring(2).Split("+"c)

                Using oSql As New clSQLQueryNew(enSqlFlags.None)

                    oSql.From.Table = xtbl.FE.Table

                    oSql.Fields.AddRange({"C0000", "C0802"})

                    ' nothing beyond the current date

                    oSql.Where.AddSimplePart(New clRowData.clFieldData("C0804", Date.Today),
                                              enClause_Operator.Clause_GreaterThan)

                    oSql.Where.AddSimplePart(New clRowData.clFieldData("C0000",
                                                                        strSearchArr(0).Trim))

                    If strSearchArr.Length = 2 Then

                        oSql.Where.AddSimplePart(New clRowData.clFieldData("C0999",
                                                                            strSearchArr(1).Trim),
                                                  enClause_Operator.Clause_StartsWith)
                    End If

                    oTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oSql.GetSQL, True, Nothing, -1)

                End Using

                ' When no row matches, the same parts are retried as a "20" search, so "C0123+AB"
                ' becomes "20123+AB" and matches C0806 = "123".
                If oTable.Rows.Count = 0 Then

                    Return FindData(DataBlock, "20" & strSearchArr(0).Trim & If(strSearchArr.Length = 2, "+" & strSearchArr(1).Trim, ""))
                End If

            ElseIf strSearch.StartsWith("20") Then

                ' The first two characters are always dropped, so a plain input such as "2045" is
                ' searched as C0806 = "45".
                Dim strSearchArr() As String = strSearch.Substring(2).Split("+"c)

                Using oSql As New clSQLQueryNew(enSqlFlags.None)

                    oSql.From.Table = xtbl.FE.Table

                    oSql.Fields.AddRange({"C0000", "C0802"})

                    ' nothing beyond the current date

                    oSql.Where.AddSimplePart(New clRowData.clFieldData("C0804", Date.Today),
                                              enClause_Operator.Clause_GreaterThan)

                    oSql.Where.AddSimplePart(
                    New clRowData.clFieldData("C0806", strSearchArr(0).Trim))

                    If strSearchArr.Length = 2 Then

                        oSql.Where.AddSimplePart(New clRowData.clFieldData("C0999",
                                                                            strSearchArr(1).Trim),
                                                  enClause_Operator.Clause_StartsWith)
                    End If

                    oTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oSql.GetSQL, True, Nothing, -1)

                End Using
            Else

                Dim strSearchArr() As String = strSearch.Split("+"c)

                Using oSql As New clSQLQueryNew(enSqlFlags.None)

                    oSql.From.Table = xtbl.FE.Table

                    oSql.Fields.AddRange({"C0000", "C0802"})

                    ' nothing beyond the current date

                    oSql.Where.AddSimplePart(New clRowData.clFieldData("C0804", Date.Today),
                                              enClause_Operator.Clause_GreaterThan)

                    oSql.Where.AddSimplePart(New clRowData.clFieldData("C0806",
                                                                        strSearchArr(0).Trim))

                    If strSearchArr.Length = 2 Then

                        oSql.Where.AddSimplePart(New clRowData.clFieldData("C0999",
                                                                            strSearchArr(1).Trim),
                                                  enClause_Operator.Clause_StartsWith)
                    End If

                    oTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oSql.GetSQL, True, Nothing, -1)

                End Using

                ' Only this plain branch turns an empty result into Nothing; the comma and "20"
                ' searches can return an empty table, which GetData then treats as no data.
                If oTable.Rows.Count = 0 Then
                    oTable = Nothing
                End If
            End If
        End If

        Return oTable

    End Function

    ''' <summary>
    ''' Adds one string column per xtbl.FD entry linked through C16C0 to each found contract row,
    ''' named by C1800 and filled from C1802, and then lets the configured data acquisition script
    ''' pre-import the same table, which is returned.
    ''' </summary>
    Public Shared Function GetData(DataBlock As clDataBlock,
                                    oRights As Dictionary(Of TableMap.Entry, clImport.clImportRights),
                                    oTable As DataTable) As DataTable

        ' adds the field values from the xtbl.FD table as columns to the found rows

        If oTable Is Nothing Then Return Nothing

        Dim strKeyFieldC0000 As String = (FieldMap("C0000")).RealFieldName
        Dim strKeyFieldC1800 As String = (FieldMap("C1800")).RealFieldName
        Dim strKeyFieldC1802 As String = (FieldMap("C1802")).RealFieldName

        For Each oRow As DataRow In oTable.Rows
            Dim strContractNumber As String = MakeText(oRow.Item(strKeyFieldC0000))

            If (Not String.IsNullOrEmpty(strContractNumber)) Then
                Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
                oSQL.From.Table = xtbl.FD.Table
                oSQL.Where.AddSimplePart(New clRowData.clFieldData("C16C0", strContractNumber))

                For Each oRowFD As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(oSQL.GetSQL, True, Nothing, -1).Rows

                    Dim strColumn As String = MakeText(oRowFD.Item(strKeyFieldC1800))

                    Dim strData As String

                    ' Values are decoded with mdDeEncode when database fields are stored
                    ' XML-encoded, unless the debug flag is set.
                    If Settings.DBProps.XmlEncodeDatabaseFields AndAlso Not IsDebugFlagTrue("DISABLE_131981_DECODE_EXTERNAL_DATA_ENTRY_VALUES") Then
                        strData = mdDeEncode.Decode(MakeText(oRowFD.Item(strKeyFieldC1802)))
                    Else
                        strData = MakeText(oRowFD.Item(strKeyFieldC1802))
                    End If

                    If Not oTable.Columns.Contains(strColumn) Then

                        'add column if not found
                        oTable.Columns.Add(New DataColumn(strColumn, GetType(String)))
                    End If

                    oRow.Item(strColumn) = strData

                Next

                ' With exactly one found row, that preentered entry is made the DataBlock's unique
                ' xtbl.FE identifier, which InitStep8 later fills its form from.
                If oTable.Rows.Count = 1 Then

                    'set the entry that is connected to the selected contract
                    DataBlock.SetUniqueID(New clRowIdentifier(strContractNumber,
                                                               xtbl.FE.Table))

                End If
            End If

        Next

        ' do a return and/or loading of field data from data acquisition script
        Dim oColumnList = New Dictionary(Of String, String)
        Dim strScriptName = Settings.DBProps.DataAcquisitionScript.Value

        ' Without a configured script the table is returned with only the added columns.
        If Not String.IsNullOrEmpty(strScriptName) Then

            Dim colimp = clImport.InitImportCustomerContractScript(DataBlock,
                                                                    strScriptName,
                                                                    False,
                                                                    oRights,
                                                                    oColumnList,
                                                                    Nothing,
                                                                    True)

            colimp.PreImport(DataBlock, oTable)
        End If

        Return oTable

    End Function

    ''' <summary>
    ''' The numeric values are compared only for equality; the order matters just for the status
    ''' text.
    ''' </summary>
    Public Enum enDataMode
        enManual = 0
        enPreentered
        enScanBefore
    End Enum

    ''' <summary>
    ''' Values 1 to 8 match the panel names Tab1 to Tab8, and Navigate and SetNextPageStatus compare
    ''' them to order the pages; both document pages share the label "Dokumente".
    ''' </summary>
    Public Enum enDataPages
        <Description("VertragsNr")> en1ContractNo = 1
        <Description("Dokumente")> en2ScanBefore
        <Description("Kunde suchen")> en3SearchCustomer
        <Description("Kunde")> en4EditCustomer
        <Description("Vertrag")> en5EditContract
        <Description("Konto")> en6EditBankAccount
        <Description("Dokumente")> en7ScanLater
        <Description("Zuweisung")> en8AssignDocuments
    End Enum

    Private Sub SplitContainerTab1_Resize(sender As Object, e As EventArgs) Handles SplitContainerTab1.Resize

        ' Keeps the old-products checkbox right-aligned with the product tree's right edge
        ' whenever the split container is resized.
        checkOldProducts.Location = New Point(FilterTreeProduct.Left + FilterTreeProduct.Width - checkOldProducts.Width, checkOldProducts.Top)

    End Sub
End Class
