' Runs a step-by-step data-entry form built from a wizard definition loaded by name, with one tab
' panel and one numbered breadcrumb per pane. The constructor loads the definition into mWizard,
' and InitTabs builds the breadcrumbs and panels. Each navigation goes through
' TabManager_BeforeNavigate, which validates when moving forward, and then TabManager_Navigate,
' which saves the pane being left, builds the new one in ShowPane and recolours the breadcrumbs.
' mnActiveTab is shared by all of these and must still name the old pane while SaveData runs. When
' SaveImmediate is off, SaveData only gathers control values into the DataBlock instead of saving
' through the pane's control.
Imports eAgentur.mdTools
Imports eAgentur.mdGlobals
Imports mimevel.crypto
Imports mimevel.common.winforms
Imports mimevel.common.extensions
Imports mimevel.common.Exceptions

Public Class frmWizard
    Inherits frmManagedForm
    ''' <summary>
    ''' Extra values handed to every pane's Fill call; may be Nothing.
    ''' </summary>
    Private moControlData As Dictionary(Of String, Object)

    ''' <summary>
    ''' One breadcrumb per pane, in pane order, so a list index equals a pane index.
    ''' </summary>
    Private Breadcrumbs As New List(Of ucBreadcrumb)
    Private WithEvents mctrMain As ucCustomForm
    Private WithEvents mctrMainMasterDetail As ucMasterDetail

    Protected mWizard As ucWizard

    Public Sub New()
        MyBase.New()

        Call InitializeComponent()
        MyBase.Initialized = True

    End Sub

    ''' <summary>
    ''' Accepts either a registered custom form name or raw XML starting with "&lt;xml". In both
    ''' cases the resulting name, not the XML, is what LoadWizardInCache uses to build the wizard.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strCustomFormName As String, Optional ByVal oControlData As Dictionary(Of String, Object) = Nothing)

        MyBase.New(oDataBlock, True)
        Call InitializeComponent()
        MyBase.Initialized = True
        ' pnlMain0 from the designer serves as the panel for pane 0; InitTabs adds the panels for
        ' panes 1 and above.
        Call TabManager.MainControl.Controls.Add(Me.pnlMain0)
        moControlData = oControlData
        ' -1 matches no pane, so the first ShowPane(0) counts as a change and builds the pane.
        mnActiveTab = -1
        Dim strXML As String = Nothing
        If strCustomFormName.StartsWithCI("<xml") Then
            strXML = strCustomFormName
            ' Gives inline XML a synthetic name from its hash; Abs keeps a minus sign out of the
            ' form name.
            strCustomFormName = "TempCustomForm_" & System.Math.Abs(strXML.GetHashCode)
        Else
            Dim oCustomForm As clCustomForm.clCustomFormInfo = mdCustomForm.GetCustomForm(oDataBlock, strCustomFormName)
            If oCustomForm IsNot Nothing Then
                strXML = oCustomForm.XML
                strCustomFormName = oCustomForm.RealName
            End If
        End If

        MyBase.Name = MyBase.Name & "_" & strCustomFormName
        MyBase.Initialized = True
        LoadWizardInCache(strCustomFormName)
        TabManager.ShowSaveIcon = mWizard.ShowSaveIcon
        Call InitTabs()

    End Sub

    Public Shared Function CreateInstance(ByVal oDataBlock As clDataBlock, ByVal strCustomFormName As String) As frmWizard
        Return New frmWizard(oDataBlock, strCustomFormName, Nothing)
    End Function

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)

    End Sub
    ''' <summary>
    ''' With a non-system theme, every header and body area is painted in the window colour, so the
    ''' wizard looks like one surface.
    ''' </summary>
    Private Sub frmWizard_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Not clTheme.IsSystemTheme Then
            pnlHeader.BackColor = SystemColors.Window
            pnlMain0.BackColor = SystemColors.Window
            BreadCrumbPanel.BackColor = SystemColors.Window
            lblDescription.BackColor = SystemColors.Window
            PictureBox.BackColor = SystemColors.Window
            TabManager.BackColor = SystemColors.Window
            Me.BackColor = SystemColors.Window
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the form closes without OK; TabManager_Done sets OK first, so finishing the
    ''' wizard skips this prompt. Without SaveImmediate, the prompt is shown whenever the active tab
    ''' is not the first. With SaveImmediate, it is shown only if the control on the current pane is
    ''' dirty; because ShowPane clears whichever reference is unused, only the present control is
    ''' checked.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        If Me.DialogResult <> System.Windows.Forms.DialogResult.OK Then
            If mWizard.SaveImmediate OrElse mnActiveTab <> 0 Then
                If Not mWizard.SaveImmediate OrElse ((Me.mctrMain Is Nothing OrElse mctrMain.IsDirty) AndAlso (Me.mctrMainMasterDetail Is Nothing OrElse mctrMainMasterDetail.changed)) Then
                    Dim strMsg As String = If(mWizard.SaveImmediate, _T("Sollen die von Ihnen erfassten Daten gespeichert werden?", Nothing), _T("Sollen die von Ihnen erfassten Daten übernommen werden?", Nothing))
                    ' ShowInfo returns the code attached to the chosen option: 1000 means save,
                    ' 2000 means discard, 10000 means cancel the close.
                    Select Case _
                        ShowInfo(_T("Datenspeicherung", Nothing), strMsg, Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Nein", 2000), _Option("Abbrechen", 10000)})
                        Case 1000
                            Call SaveData()

                        Case 2000
                            For Each c As ucTabManagerPanel In TabManager.MainControl.Controls
                                c.Dispose()
                            Next
                            TabManager.Dispose()
                            mWizard.Dispose()
                            Breadcrumbs.Clear()

                            ' Tells the DataBlock not to list its still-unsaved rows, because the
                            ' user chose to discard them.
                            DataBlock.ListUnsavedRows = clDataBlock.enListUnsavedRowsMode.enNever
                            MyBase.OnFormClosing(e)

                        Case 10000
                            e.Cancel = True

                    End Select

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds all breadcrumbs and the panels for panes 1 and above, then shows pane 0. All
    ''' breadcrumbs share one size: the widest label plus 40 by 48, auto-scaled. For example, labels
    ''' measuring 60 and 95 give every crumb a width of 135 before scaling. Only the first crumb
    ''' starts active; the rest start disabled.
    ''' </summary>
    Public Sub InitTabs()
        Dim nTabIndex As Integer = 0
        Breadcrumbs.Clear()

        Dim intInitialWidth As Integer = 0
        For Each oPaneDefinition As ucWizard.PaneDefinition In mWizard.Panes
            Dim intLength As Integer = ucBreadcrumb.GetBreadcrumbStringLength(oPaneDefinition.BreadcrumbName)
            intInitialWidth = If(intInitialWidth < intLength, intLength, intInitialWidth)
        Next

        For Each oPaneDefinition As ucWizard.PaneDefinition In mWizard.Panes
            Dim oBreadCrumb As New ucBreadcrumb
            oBreadCrumb.Parent = Me.BreadCrumbPanel
            oBreadCrumb.Tag = oPaneDefinition
            oBreadCrumb.Status = ucBreadcrumb.enStatus.enDisabled
            If nTabIndex = 0 Then
                oBreadCrumb.Status = ucBreadcrumb.enStatus.enActive
            Else
                oBreadCrumb.Status = ucBreadcrumb.enStatus.enDisabled
            End If
            If nTabIndex > 0 AndAlso nTabIndex < mWizard.Panes.Count Then
                TabManager.MainControl.Controls.Add(GetNewTabManagerPanel(nTabIndex))
            End If

            ' SetBreadcrumbStatus compares Number with mnActiveTab + 1, so pane 0's crumb is
            ' expected to carry 1.
            oBreadCrumb.Number = Inc(nTabIndex, 1)
            oBreadCrumb.Text = oPaneDefinition.BreadcrumbName
            Dim size As Size = GetAutoScaled(New Size(intInitialWidth + 40, 48))
            oBreadCrumb.SuspendLayout()
            oBreadCrumb.Size = size
            oBreadCrumb.MinimumSize = size
            oBreadCrumb.MaximumSize = size
            oBreadCrumb.ResumeLayout()
            AddHandler oBreadCrumb.Click, AddressOf Me.Breadcrumb_clicked
            Breadcrumbs.Add(oBreadCrumb)
        Next

        TabManager.ShowPanel(0)
    End Sub

    ''' <summary>
    ''' Disabled crumbs ignore clicks. Otherwise the crumb's TabIndex is passed as the pane to show.
    ''' </summary>
    Public Sub Breadcrumb_clicked(sender As Object, e As EventArgs)
        Dim oBreadCrumb As ucBreadcrumb = DirectCast(sender, ucBreadcrumb)
        If oBreadCrumb.Status <> ucBreadcrumb.enStatus.enDisabled Then
            TabManager.ShowPanel(oBreadCrumb.TabIndex)
        End If
    End Sub

    Public Sub ShowNextTab()
        TabManager.ShowPanel(mnActiveTab + 1)
    End Sub

    ''' <summary>
    ''' Moving forward runs validation; moving back clears the error list, so going back is never
    ''' blocked. Errors abort the move by throwing after the message is shown. Cancel blocks moves
    ''' into a pane whose crumb is disabled.
    ''' </summary>
    Private Sub TabManager_BeforeNavigate(nPaneBefore As Integer, nPaneAfter As Integer, Direction As ucTabManager.enTabDirection, ByRef Cancel As Boolean) Handles TabManager.BeforeNavigate
        If Direction = ucTabManager.enTabDirection.enForward Then
            ValidateForm()
        Else
            mlstValidationErrors = New List(Of clControlValidatorResult)
        End If
        If nPaneBefore <> nPaneAfter AndAlso mlstValidationErrors.Count > 0 Then
            Dim msg As String = ""
            For Each oResult As clControlValidatorResult In mlstValidationErrors
                msg = msg & oResult.Message & vbNewLine
            Next
            ShowError(Me, _T("Ungültige Eingaben! Bitte korrigieren Sie diese, um fortzufahren.", Nothing), msg, Nothing, Nothing)
            Throw New MimevelException("Validation Errors")
        End If
        Cancel = Breadcrumbs(nPaneAfter).Status = ucBreadcrumb.enStatus.enDisabled
    End Sub

    Public Sub TabManager_Navigate(nPaneIndexBefore As Integer, _
                 nPaneIndexAfter As Integer, _
                 Direction As ucTabManager.enTabDirection) _
            Handles TabManager.Navigate
        ' Saves before ShowPane changes mnActiveTab, so SaveData still works on the pane being
        ' left.
        If nPaneIndexBefore <> nPaneIndexAfter Then
            Call SaveData()
        End If
        Call ShowPane(nPaneIndexAfter)
        Dim nTabIndex As Integer = nPaneIndexAfter + 1
        ' The crumb after the new pane re-applies its status, which can turn the Next button off.
        If Breadcrumbs.Count > nTabIndex Then
            SetNextPageStatus(Breadcrumbs(nTabIndex).Status)
        End If

    End Sub

    ''' <summary>
    ''' Applies nStatus to the crumb after the active pane and does nothing on the last pane. A
    ''' disabled status also disables every crumb whose Number exceeds mnActiveTab. A pane whose
    ''' ShowNextButton is off (other than the last) always disables the Next button and the next
    ''' crumb. Otherwise the Next button follows nStatus.
    ''' </summary>
    Private Sub SetNextPageStatus(ByVal nStatus As ucBreadcrumb.enStatus)
        Dim nNextPage As Integer = mnActiveTab + 1
        If nNextPage <> Breadcrumbs.Count Then
            Breadcrumbs(nNextPage).Status = nStatus
            If nStatus = ucBreadcrumb.enStatus.enDisabled Then
                For Each oBreadcrumb As ucBreadcrumb In Breadcrumbs
                    If mdTypes.MakeInt(oBreadcrumb.Number) > mnActiveTab Then
                        oBreadcrumb.Status = ucBreadcrumb.enStatus.enDisabled
                    End If
                    oBreadcrumb.Refresh()
                Next
            End If
            If Not mWizard.Panes(mnActiveTab).ShowNextButton AndAlso mnActiveTab < mWizard.Panes.Count - 1 Then
                TabManager.NextButtonEnabled = mWizard.Panes(mnActiveTab).ShowNextButton
                Breadcrumbs(nNextPage).Enabled = mWizard.Panes(mnActiveTab).ShowNextButton
                Breadcrumbs(nNextPage).Status = ucBreadcrumb.enStatus.enDisabled
            Else
                TabManager.NextButtonEnabled = Not (nStatus = ucBreadcrumb.enStatus.enDisabled)
            End If
            Breadcrumbs(nNextPage).Refresh()
        End If
    End Sub

    Private mlstValidationErrors As List(Of clControlValidatorResult)
    ''' <summary>
    ''' Walks mctrMain's control tree breadth-first, opening only custom-form group boxes and forms
    ''' and checking every other control. A master-detail pane leaves mctrMain as Nothing and so
    ''' yields no errors.
    ''' </summary>
    Private Sub ValidateForm()
        mlstValidationErrors = New List(Of clControlValidatorResult)
        If Me.mctrMain IsNot Nothing Then
            Dim oGroupBoxes As New Queue(Of Control)
            oGroupBoxes.Enqueue(mctrMain)
            Do While oGroupBoxes.Count > 0
                Dim ctrl As Control = oGroupBoxes.Dequeue
                If TypeOf ctrl Is ucCustomFormGroupBox OrElse TypeOf ctrl Is ucCustomForm Then
                    For Each c As Control In ctrl.Controls
                        oGroupBoxes.Enqueue(c)
                    Next
                Else
                    Call ValidateControlPreventsSave(ctrl)
                End If

            Loop
        End If
    End Sub
    ''' <summary>
    ''' Only these four control types carry a validation result; any other control is skipped.
    ''' </summary>
    Private Sub ValidateControlPreventsSave(ByVal ctrl As Control)
        If TypeOf ctrl Is ucCustomFormValidationResult Then
            Dim oValidationResult = DirectCast(ctrl, ucCustomFormValidationResult)
            Call ValidateControlPreventsSave(oValidationResult.ValidationResult, oValidationResult)

        ElseIf TypeOf ctrl Is ucCustomFormTextBox Then
            Dim oTextBox As ucCustomFormTextBox = DirectCast(ctrl, ucCustomFormTextBox)
            Call ValidateControlPreventsSave(oTextBox.ValidationResult, oTextBox)

        ElseIf TypeOf ctrl Is ucCustomFormDateField Then
            Dim oDateField = DirectCast(ctrl, ucCustomFormDateField)
            Call ValidateControlPreventsSave(oDateField.ValidationResult, oDateField)

        ElseIf TypeOf ctrl Is ucCustomFormComboBox Then
            Dim oComboBox = DirectCast(ctrl, ucCustomFormComboBox)
            Call ValidateControlPreventsSave(oComboBox.ValidationResult, oComboBox)

        End If
    End Sub
    ''' <summary>
    ''' Collects a result only if it has a message, is worse than enInfo, and its control has
    ''' ValidationErrorPreventsSave explicitly On; Default does not count. A non-empty
    ''' ValidatorErrorMessage on the control overwrites the result's message.
    ''' </summary>
    Private Sub ValidateControlPreventsSave(ByVal oResult As clControlValidatorResult, oValidatingControl As ICustomFormValidatingControl)
        If oResult IsNot Nothing AndAlso
            Not IsEmpty(oResult.Message) AndAlso
            oResult.Result <> clControlValidatorResult.enValidationResult.enInfo AndAlso
            oValidatingControl.ValidationErrorPreventsSave = mdTypes.enOnOffDefault.On Then
            If mdTools.IsNotEmpty(oValidatingControl.ValidatorErrorMessage) Then
                oResult.Message = oValidatingControl.ValidatorErrorMessage
            End If
            mlstValidationErrors.Add(oResult)
        End If
    End Sub

    ''' <summary>
    ''' A non-modal show returns OK at once, before the user has done anything.
    ''' </summary>
    Public Overridable Function ShowAndFill(Optional bModal As Boolean = False, Optional ParentWindow As Form = Nothing) As System.Windows.Forms.DialogResult
        If bModal Then
            ShowAndFill = ShowDialogWithPos(ParentWindow)
        Else
            ShowWithPos(ParentWindow)
            ShowAndFill = DialogResult.OK
        End If
    End Function
    ''' <summary>
    ''' Without SaveImmediate, the active panel's control values are gathered into the DataBlock for
    ''' the pane's TableID, falling back to the wizard's TableID, and nothing is written through the
    ''' pane control. With SaveImmediate, the pane's control saves and then refills from its
    ''' FillBase so the pane shows stored values. Errors are shown and not passed on.
    ''' </summary>
    Public Sub SaveData()
        If Not mWizard.SaveImmediate Then
            Dim strTableID As String = If(IsNotEmpty(mWizard.Panes(mnActiveTab).TableID), mWizard.Panes(mnActiveTab).TableID, mWizard.TableID)
            DataBlock.GatherControlDataForUpdate(Me.TabManager.MainControl.Controls(mnActiveTab).Controls, strTableID, False, False, False, Nothing)
            Exit Sub
        End If

        Try
            If mnActiveTab < 0 Then Exit Sub
            If Me.TabManager.MainControl.Controls(mnActiveTab).Controls.Contains(Me.mctrMain) Then
                Using mdHourglass.SetHourglass(Me)
                    mctrMain.InvokeSave(Nothing, Nothing)
                    mctrMain.Fill(clDataBlock.enFillMode.enFillAll, mctrMain.FillBase, Nothing)
                End Using
            ElseIf Me.TabManager.MainControl.Controls(mnActiveTab).Controls.Contains(Me.mctrMainMasterDetail) Then
                Using mdHourglass.SetHourglass(Me)
                    mctrMainMasterDetail.Save(Nothing)
                    mctrMainMasterDetail.Fill(clDataBlock.enFillMode.enFillAll, mctrMainMasterDetail.FillBase, Nothing)
                End Using
            End If
        Catch ex As Exception
            Call ShowError(ex, _T("Bei der Speicherung der Daten ist ein Fehler aufgetreten.", Nothing), True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the header form on every pane change, filled for the wizard row. Without
    ''' SaveImmediate, Prefetch is cleared before filling. Also shows the pane's hint text.
    ''' </summary>
    Private Sub SetWizardHeaders(nIndex As Integer)
        Me.pnlHeader.Controls.Clear()
        Dim oFormHeader As New ucCustomForm(DataBlock)
        oFormHeader.LoadAsSubControl(pnlHeader, False)
        oFormHeader.Dock = DockStyle.Fill
        oFormHeader.ShowLogButton = False
        oFormHeader.LoadXML(mdCustomForm.GetCustomForm(DataBlock, mWizard.HeaderForm))
        If Not mWizard.SaveImmediate Then
            oFormHeader.Prefetch = Nothing
        End If
        oFormHeader.Fill(clDataBlock.enFillMode.enFillAll, mWizard.WizardRowIdentifier, Nothing)
        lblDescription.Text = mWizard.Panes(nIndex).HintText
    End Sub
    Private mnActiveTab As Integer
    ''' <summary>
    ''' Builds the pane only when the index changes: clears its panel, drops both control references
    ''' and sets mnActiveTab. It then loads the pane's first page as a custom form or a
    ''' master-detail control. Breadcrumb status is recomputed even when the pane does not change.
    ''' </summary>
    Private Sub ShowPane(nIndex As Integer)
        If nIndex <> mnActiveTab Then
            SetWizardHeaders(nIndex)
            Me.SuspendLayout()
            If Me.TabManager.MainControl.Controls(nIndex).Controls.Count > 0 Then
                Me.TabManager.MainControl.Controls(nIndex).Controls.Clear()
            End If
            mctrMain = Nothing
            mctrMainMasterDetail = Nothing
            mnActiveTab = nIndex
            If TypeOf mWizard.Panes(nIndex).Pages(0) Is ucDataExplorer.clPageList.clPageDescriptorCustomForm Then
                ' Takes the first child of the page produced by the data explorer and moves it
                ' onto this wizard's panel.
                mctrMain = DirectCast(mWizard.Panes(nIndex).Pages(0).GetPage(mWizard.DataExplorer, False).Controls(0), ucCustomForm)
                mctrMain.Parent = Me.TabManager.MainControl.Controls(nIndex)
                mctrMain.Dock = DockStyle.Fill
                mctrMain.ShowLogButton = True
                mctrMain.AutoScroll = True
                mctrMain.Fill(clDataBlock.enFillMode.enFillAll, mWizard.WizardRowIdentifier, moControlData)
                Me.TabManager.MainControl.Controls(nIndex).Controls.Add(mctrMain)
            ElseIf TypeOf mWizard.Panes(nIndex).Pages(0) Is ucDataExplorer.clPageList.clPageDescriptorMasterDetail Then
                mctrMainMasterDetail = DirectCast(mWizard.Panes(nIndex).Pages(0).GetPage(mWizard.DataExplorer, False).Controls(0), ucMasterDetail)
                mctrMainMasterDetail.Parent = Me.TabManager.MainControl.Controls(nIndex)
                mctrMainMasterDetail.Dock = DockStyle.Fill
                mctrMainMasterDetail.Fill(clDataBlock.enFillMode.enFillAll, mWizard.WizardRowIdentifier, moControlData)
                Me.TabManager.MainControl.Controls(nIndex).Controls.Add(mctrMainMasterDetail)
            End If
        End If
        SetBreadcrumbStatus()
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Marks every crumb that is not disabled by its place relative to the active pane. For
    ''' example, with mnActiveTab = 1, crumb 1 becomes worked, crumb 2 active and crumbs 3 and up
    ''' normal.
    ''' </summary>
    Private Sub SetBreadcrumbStatus()
        Dim nNextPage As Integer = mnActiveTab + 1
        For Each oBreadCrumb As ucBreadcrumb In Breadcrumbs
            Dim nOrdinal As Integer = oBreadCrumb.Number
            If oBreadCrumb.Status <> ucBreadcrumb.enStatus.enDisabled Then
                If nOrdinal < nNextPage Then oBreadCrumb.Status = ucBreadcrumb.enStatus.enWorked
                If nOrdinal = nNextPage Then oBreadCrumb.Status = ucBreadcrumb.enStatus.enActive
                If nOrdinal > nNextPage Then oBreadCrumb.Status = ucBreadcrumb.enStatus.enNormal
                oBreadCrumb.Refresh()
            End If
        Next
        SetNextPageStatus(ucBreadcrumb.enStatus.enNormal)
    End Sub

    ''' <summary>
    ''' Creates the panel for pane n and gives the final pane the enLast style. Dock Fill later
    ''' overrides the initial size.
    ''' </summary>
    Public Function GetNewTabManagerPanel(ByVal n As Integer) As ucTabManagerPanel
        Dim oNewTabManagerPanel As New ucTabManagerPanel
        oNewTabManagerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        oNewTabManagerPanel.Name = "pnlMain" & n
        oNewTabManagerPanel.Size = New System.Drawing.Size(GetAutoScaledX(328), GetAutoScaledY(176))
        If n = mWizard.Panes.Count - 1 Then
            oNewTabManagerPanel.Style = ucTabManager.enTabStyle.enLast
        Else
            oNewTabManagerPanel.Style = ucTabManager.enTabStyle.enNormal
        End If
        GetNewTabManagerPanel = oNewTabManagerPanel
    End Function

    ''' <summary>
    ''' Builds the wizard definition and sets the title and icon. The info picture uses the smallest
    ''' of 16, 32 or 48 that is at least the box height; for example, a height of 24 gives the 32
    ''' image. On failure an error is shown and mWizard is not set.
    ''' </summary>
    Public Sub LoadWizardInCache(ByVal strWizardName As String)
        Try
            mWizard = New ucWizard(DataBlock, strWizardName)
            SetTitle(mWizard.Title)
            SetIcon(mWizard.WizardImage)
            If Me.PictureBox.Height <= 16 Then
                Me.PictureBox.Image = IconStore.GetImage("info", 16, clIconStore.enIconState.NormalIcon)
            ElseIf Me.PictureBox.Height <= 32 Then
                Me.PictureBox.Image = IconStore.GetImage("info", 32, clIconStore.enIconState.NormalIcon)
            Else
                Me.PictureBox.Image = IconStore.GetImage("info", 48, clIconStore.enIconState.NormalIcon)
            End If
        Catch ex As Exception
            ShowError(ex, _T("Es Konnte kein Datensatz für den Wizard erstellt werden", Nothing), True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the last pane and closes with OK, which skips the discard prompt in OnFormClosing.
    ''' </summary>
    Private Sub TabManager_Done() Handles TabManager.Done
        Try
            SaveData()
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ShowError(ex, _T("Bei der Beendung ist ein Fehler aufgetreten.", Nothing), True)
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended for the whole drag and resumed once at the end, and every child is then
    ''' repainted.
    ''' </summary>
    Private Sub Form_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
        Me.SuspendLayout()
    End Sub

    Private Sub Form_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        Me.ResumeLayout(True)
        Me.Invalidate(True)
    End Sub
End Class
