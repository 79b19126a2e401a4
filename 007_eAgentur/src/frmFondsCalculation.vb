' Manages the fund calculation runs of one calculation profile for one period. Fill clones the
' chosen profile row into moFillBasis, sets up the period navigator from that row and raises the
' navigated event. LoadData then loads the run for profile, owner and period, or presets a new
' one, into moRun and binds its items to gridCalcItems. RunAction and RunBooking both work on
' moRun.CheckedItems in two passes: they first validate every checked item and abort on any error,
' then process the items with a progress callback that reserves 100 units per item. RunAction also
' needs moFillBasis, which it uses as the target of a session lock.
Partial Public Class frmFondsCalculation
    Inherits frmDataPaneForm

    Public WithEvents btnSimulatePaymentFile As MimevelControlsButton
    Friend WithEvents pnlRightAlignedTopButtonPanel As System.Windows.Forms.Panel

    Private mColLocks As New List(Of clSessionInfo.clLockAction)
    ''' <summary>
    ''' Filled in OnLoad with the four group boxes, the results tab and the selector, and LoadData
    ''' enables each of them again before loading a run.
    ''' </summary>
    Private marrLockControls As Control() = Nothing
    Private mbInDeletion As Boolean = False
    ''' <summary>
    ''' The run that is loaded now; LoadData replaces it, Save delegates to it, and its checked
    ''' items are the input of RunAction and RunBooking.
    ''' </summary>
    Private moRun As clFondsCalcRun
    ''' <summary>
    ''' The cloned profile row from Fill; its Key and Owner filter the run query in LoadData and
    ''' identify the lock in RunAction, so Fill must run before either.
    ''' </summary>
    Private moFillBasis As clRowData = Nothing
    ''' <summary>
    ''' Starts as True and is cleared both when loading completes and at the end of every LoadData.
    ''' </summary>
    Private mbBlockUpdates As Boolean = True
    Private mDueDate As Date? = Nothing
    Private mLastDueDate As Date? = Nothing
    Private nToolTipShowTime As Double = 0

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The base OnLoad runs before translation, so the controls it sets up are translated as
        ' well.
        mdLocalizer.TranslateControl(Me)
        ToolTip.SetToolTip(btCopy, _T("kopiert die markierten Berechnungen"))
        ToolTip.SetToolTip(btDelete, _T("löscht die markierten Berechnungen"))
        ToolTip.SetToolTip(btAddNew, _T("erstellt eine neue Berechnung"))
        ToolTip.SetToolTip(btUncheckAll, _T("wählt alle Datensätze ab"))
        ToolTip.SetToolTip(btCheckAll, _T("wählt alle Datensätze aus"))
        ToolTip.SetToolTip(btAddNewValue, _T("fügt einen neuen Wert zu den berechneten Werten hinzu"))
        ToolTip.SetToolTip(btImport, _T("importiert eine Berechnung"))
        ToolTip.SetToolTip(btExport, _T("exportiert die makierten Berechnungen"))

        ' Setting AutomaticDelay in WinForms also derives the other delays, so 750 gives an
        ' initial delay of 750 ms, a popup duration of 7500 ms and a reshow delay of 150 ms.
        ToolTip.AutomaticDelay = 750
        SetTitle(_T("Fonds Berechnung"))

        marrLockControls = {
            GroupBox1, GroupBox2, GroupBox3, GroupBox4,
            tabResults, groupSelector}

        ' The grid is given the check-all and uncheck-all buttons and the count label. Three texts
        ' follow for zero, one and many selected calculations, and the many text has a {0}
        ' placeholder for the number.
        gridCalcItems.SetCheckControls(btCheckAll, btUncheckAll, lblCount)
        gridCalcItems.SelectedZeroRowsText = "Aktuell sind keine Berechnungen ausgewählt"
        gridCalcItems.SelectedOneRowText = "Aktuell ist eine Berechnung ausgewählt"
        gridCalcItems.SelectedManyRowsText = "Aktuell sind {0} Berechnungen ausgewählt"

        ' Each result grid gets its own search box, so a filter on one tab does not affect the
        ' others.
        gridValues.SearchTextBoxControl = SearchValuesTextBoxControl
        gridTrans.SearchTextBoxControl = SearchTransTextBoxControl
        gridShareTrans.SearchTextBoxControl = SearchShareTransTextBoxControl
        gridReceipt.SearchTextBoxControl = SearchReceiptTextBoxControl
        gridEvents.SearchTextBoxControl = SearchEventsTextBoxControl

    End Sub

    ''' <summary>
    ''' Initialized is set last, so the OnLayout and splitter handlers skip repositioning until the
    ''' designer controls and images exist.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        InitBitmapButtons()
        Initialized = True
    End Sub

    ''' <summary>
    ''' Does the same as the parameterless constructor, but passes the data explorer to the base
    ''' form first.
    ''' </summary>
    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        InitBitmapButtons()
        Initialized = True
    End Sub

    ''' <summary>
    ''' Assigns the shared resource images; the three copy buttons share one image, and the
    ''' add-value button uses the smaller 14 pixel variant.
    ''' </summary>
    Public Sub InitBitmapButtons()
        btCopyPrevPeriod.Image = mimevel.res.Instances.Image("copy_16")
        btCopyOtherPeriod.Image = mimevel.res.Instances.Image("copy_16")
        btCopy.Image = mimevel.res.Instances.Image("copy_16")
        btCalcStats.Image = mimevel.res.Instances.Image("calculator_16")
        btDelete.Image = mimevel.res.Instances.Image("delete_16")
        btAddNew.Image = mimevel.res.Instances.Image("add_16")
        btCheckAll.Image = mimevel.res.Instances.Image("check_checked_16")
        btUncheckAll.Image = mimevel.res.Instances.Image("check_unchecked_16")
        btAddNewValue.Image = mimevel.res.Instances.Image("add_14")
        btImport.Image = mimevel.res.Instances.Image("import_16")
        btExport.Image = mimevel.res.Instances.Image("export_16")
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' The base layout runs first, and repositioning happens only for layouts of the form itself
    ''' once it is initialized.
    ''' </summary>
    Protected Overrides Sub OnLayout(layoutEvent As LayoutEventArgs)
        MyBase.OnLayout(layoutEvent)
        ' When another covnrol is added to frmFondsCalculation, this code will RepositionPanelContents() for both Controls.

        ' The following check prevents OnLayout tp process during a TabPage switch.
        If layoutEvent.AffectedControl IsNot Me Then Return
        If Initialized = False Then Exit Sub
        Call RepositionPanelContents()
    End Sub

    ''' <summary>
    ''' Makes the selector and the results tab as large as the two split panels. The width guard
    ''' means a form 640 pixels wide keeps its current sizes, and so does a form without a window
    ''' handle.
    ''' </summary>
    Sub RepositionPanelContents()
        ' The Width test prevents RepositionPanelContents() from being triggered with illegal sizes during TabPage switching.
        If Me.Size.Width > 800 AndAlso Me.IsHandleCreated Then
            groupSelector.Size = splitMain.Panel1.Size
            tabResults.Size = splitMain.Panel2.Size
        End If
    End Sub

    ''' <summary>
    ''' Despite the Panel1 in its name, this handler reacts to size changes of the whole split
    ''' container.
    ''' </summary>
    Private Sub splitMain_Panel1_SizeChanged(sender As Object, e As EventArgs) Handles splitMain.SizeChanged
        If Initialized = False Then Exit Sub
        Call RepositionPanelContents()
    End Sub

    ''' <summary>
    ''' Runs once loading has completed; only from this point is the splitter distance saved
    ''' automatically.
    ''' </summary>
    Private Sub frmFondsCalculation_LoadCompleted(sender As Object, e As EventArgs) Handles Me.LoadCompleted
        mbBlockUpdates = False

        ' Enable the Auto Save Splitter Setting
        splitMain.EnableAutoSaveSplitterDistance()
    End Sub

    ''' <summary>
    ''' Returns True when all items have run, or when a test has been handed to the test window. It
    ''' returns False if the lock fails, on any validation error, when the warning dialog returns
    ''' 2000, on user cancellation, or on an exception.
    ''' </summary>
    Public Function RunAction(Progress As clProgressCallback, strLimitVertrag As String, strLimitBeteiligung As String, bTestMode As Boolean) As Boolean
        Using mdHourglass.SetHourglass(Nothing)
            ' The lock covers the current profile key and owner, so a second session cannot run
            ' the same profile at the same time.
            Dim oLock = mdGlobals.SessionInfo.CreateLockAction(DataBlock.GetDataEngine(), clSessionInfo.enLockAction.enFondsCalc, moFillBasis.Owner, moFillBasis.Key)
            If Not oLock.LockAction(8) Then
                oLock.ShowWarnMessage()
                Return False
            End If
            ' The Finally block releases the lock on every exit from this Try, including the early
            ' Return statements.
            Try
                Dim arrErrors As New List(Of String)
                Dim arrWarnings As New List(Of String)

                ' For the user interface
                moRun.TestMode = bTestMode

                ' This is the validation pass. An item that fails is unchecked, and the grid
                ' refresh afterwards shows which items were dropped.
                For Each oItem In moRun.CheckedItems
                    Dim nRecipientsCount = oItem.CheckRun(bTestMode, arrWarnings, arrErrors)

                    ' A positive recipient count from CheckRun unchecks the item without adding an
                    ' error here; only a result of zero goes on to the recipient query.
                    If nRecipientsCount > 0 Then
                        oItem.Checked = False
                    Else
                        ' Sets the item's identifier as the unique ID on the data block before its
                        ' recipients are queried.
                        DataBlock.SetUniqueID(oItem.Identifier)

                        Dim nCount = oItem.QueryRecipients(strLimitVertrag, strLimitBeteiligung)

                        ' A BerechnungsEbene of "20" selects the contract wording, and any other
                        ' value selects the participation wording; both are used only in messages.
                        Dim entityString As String = IIf(oItem.BerechnungsEbene = "20", "Vertrag", "Beteiligung")
                        Dim entitiesString As String = IIf(oItem.BerechnungsEbene = "20", "Verträge", "Beteiligungen")

                        ' With no recipients the item is unchecked. In normal mode this is always
                        ' an error. In test mode without a contract limit it is an error only if
                        ' this is the single checked item; with two checked items it is dropped
                        ' silently. In test mode with a limit, the error names the key selected in
                        ' the explorer. The count check runs before the uncheck below.
                        If nCount = 0 Then
                            If bTestMode And String.IsNullOrEmpty(strLimitVertrag) And moRun.CheckedItems.Count = 1 Then
                                arrErrors.Add(_TF("Es wurden bei der Berechnung {0} keine {1} gefunden die dem Filterkriterium entsprechen. Die Testberechnung wird abgebrochen.", oItem.Name, entitiesString))
                            End If
                            oItem.Checked = False
                            If Not bTestMode Then arrErrors.Add(_TF("Es wurden bei der Berechnung {0} keine {1} gefunden die dem Filterkriterium entsprechen. Die Aktion wird abgebrochen.", oItem.Name, entitiesString))
                            If bTestMode And Not String.IsNullOrEmpty(strLimitVertrag) Then arrErrors.Add(_TF("Der ausgewählte {0} {1} ist für diese Berechnung aufgrund der Filtereinstellungen nicht gültig. Eine Testberechnung kann daher nicht durchgeführt werden.", entityString, frmMain.GetInstance.DataExplorer.ActiveTab.SelectedItem.Key))
                        Else
                            oItem.CalcDateDiffs()
                            ' The start and end check runs only when both dates are set. A failing
                            ' item skips the interest-day check through Continue For.
                            If oItem.Startdatum IsNot Nothing AndAlso oItem.Enddatum IsNot Nothing Then
                                If oItem.Startdatum > oItem.Enddatum Then
                                    oItem.Checked = False
                                    arrErrors.Add(_TF("Bei der Berechnung {0} liegt das Startdatum nach dem Enddatum. Die Aktion wird abgebrochen.", oItem.Name))
                                    Continue For
                                End If
                            End If
                            If oItem.ZinsTageJahr = 0 Then
                                oItem.Checked = False
                                arrErrors.Add(_TF("Bei der Berechnung {0} wurden 0 Zinstage im Jahr festgestellt. Die Aktion wird abgebrochen.", oItem.Name))
                            End If
                        End If
                    End If
                Next

                gridCalcItems.Refresh()

                ' The generic "nothing selected" error is added only when there is no specific
                ' error, so the user sees the real reasons instead.
                If moRun.CheckedItems.Count = 0 And arrErrors.Count = 0 Then
                    arrErrors.Add(_T("Es wurden keine Berechnungen ausgewählt. Die Aktion wird abgebrochen."))
                End If

                ' A single error stops the whole action before any item runs.
                If arrErrors.Count > 0 Then
                    ShowInfo(_T("Berechnungen und Transaktionen"), _T("Die Aktion kann nicht ausgeführt werden, ES sind Fehler bei der Initialisierung aufgetreten."), String.Join(vbNewLine, arrErrors.ToArray))
                    Return False
                End If

                If arrWarnings.Count > 0 Then
                    If ShowInfo(_T("Berechnungen und Transaktionen"),
                                _T("Es sind Probleme bei der Initialisierung aufgetreten."),
                                String.Join(vbNewLine, arrWarnings.ToArray),
                                buttons:={_T("Abrechnung durchführen"), _T("Vorgang abbrechen")}) = 2000 Then
                        Return False
                    End If
                End If

                ' Reserves 100 units per checked item; three items give a maximum of 300.
                Progress.ProgressMax = moRun.CheckedItems.Count * 100

                For Each oItem In moRun.CheckedItems
                    Progress.Message = String.Format("Berechnung {0}/{1}", oItem.Name, oItem.Owner)

                    ' An item without recipients just moves the progress on by its 100 units.
                    If oItem.Recipients IsNot Nothing Then
                        If bTestMode Then
                            ' The test window is shown so it can take the progress callback, and
                            ' it gets the whole progress range. It is hidden while the procedure
                            ' runs and shown again afterwards.
                            frmProvTest.GetInstance(DataBlock).Show(frmProvTest.enRunType.enBerechnungenUndTransaktionen)
                            frmProvTest.GetInstance(DataBlock).Progress = Progress.SubProgress(Progress.ProgressMax)
                            frmProvTest.GetInstance(DataBlock).Hide()
                            frmProvTest.GetInstance(DataBlock).RunProcedure(frmProvTest.enRunType.enBerechnungenUndTransaktionen, oItem.Recipients.ToArray, oItem)
                            frmProvTest.GetInstance(DataBlock).Show()
                            ' The handler hides the test window when this form closes. A new
                            ' handler is added on every test run.
                            AddHandler Me.FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                                           frmProvTest.GetInstance(DataBlock).Hide()
                                                       End Sub
                            ' Test mode returns after the first item with recipients, so no later
                            ' checked item is processed.
                            Return True

                        Else
                            ' The item is reset, prepared and saved before the mass action starts,
                            ' and it is reset again afterwards.
                            oItem.Reset()
                            oItem.PrepareRun(Me)
                            oItem.Save()
                            gridCalcItems.Refresh()

                            Dim subProgress As clProgressCallback = Progress.SubProgress(100)
                            Dim invoker As New clFondsCalcMassAction(DataBlock, subProgress, oItem.Recipients, oItem, bTestMode, Nothing)
                            invoker.Start()
                            subProgress.Done(True)

                            oItem.Reset()
                        End If
                    Else
                        Progress.Increment(100)
                    End If
                    ' Cancellation is checked after each item, so items that have already run keep
                    ' their results.
                    If Progress.UserTerminated Then Return False
                Next

                Return True

            Catch ex As Exception
                ShowError(ex)
                Return False
            Finally
                oLock.ReleaseAction()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Does nothing when riSub is Nothing. It reads the report type row that the calculation points
    ''' to, and only if that row's status is 0 does it move the navigator to the type's period. It
    ''' then makes the matching item the single selected and checked one.
    ''' </summary>
    Friend Sub SelectItem(riSub As clRowIdentifier)
        If riSub Is Nothing = False Then
            Dim rd As clRowData = DataBlock.QueryRow(riSub, False)
            Dim berichtsTyp As clRowData = DataBlock.QueryRow(New clRowIdentifier(rd.FieldData("6I66H").ValueString,
                                                                                  xtbl.BL.Table.DefaultOwner, xtbl.BL.Table), False)
            If berichtsTyp.Status = 0 Then
                Dim sBerichtsPeriode = berichtsTyp.FieldData("6H62B").ValueString
                If Me.Navigator.CurrentTerm <> sBerichtsPeriode _
                    Then Me.Navigator.CurrentTerm = sBerichtsPeriode

                For Each oItem In moRun.Items
                    If oItem.Identifier = riSub Then
                        ' Unchecking everything first leaves the target as the only checked
                        ' calculation.
                        btUncheckAll.PerformClick()
                        gridCalcItems.SelectedItem = oItem
                        gridCalcItems.ScrollToRow(gridCalcItems.SelectedRow.Index)
                        oItem.Checked = True
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Holds the calculation term of the previous ConfigureNavigator call, which is Nothing before
    ''' the first call or after a profile without a term.
    ''' </summary>
    Dim dex As Integer?

    ''' <summary>
    ''' A profile with a term uses filtered, term-based navigation; a profile without one uses the
    ''' fixed interval stored in the profile row.
    ''' </summary>
    Sub ConfigureNavigator(oPlan As clRowData)
        Dim nCalcTerm = oPlan.FieldData("6F806").ValueIntegerNullable

        If nCalcTerm IsNot Nothing Then
            Navigator.EnableInfinityButton = True
            Navigator.FilterEnabled = True
            Navigator.EnableInfinityButton = False
            ' The fixed interval is cleared only when the previous profile had no term, or on the
            ' first call.
            If dex Is Nothing Then Navigator.FixedIntervall = Nothing

            ' The first object derives the term from the profile's term and the current time; the
            ' second reads the navigator's current term.
            Dim terms As New clCalcTerms(nCalcTerm.Value, Now, 0)
            Dim terms2 = New clCalcTerms(Navigator.CurrentTerm, 0)

            Navigator.ExistingDates.Clear()

            ' The current term is reset when the term type changes, when the current date is
            ' before 1980, or when the term differs from the one stored in dex, for example when
            ' the user switches to a profile with another term.
            If terms2.TermType <> terms.TermType OrElse Navigator.CurrentDate.Year < 1980 OrElse MakeInt(dex) <> MakeInt(nCalcTerm) Then Navigator.CurrentTerm = terms.Term

            ' now scan for premade existing dates
            If terms.TermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                Using odr = DataBlock.GetDataEngine.GetDataReaderFromQuery("SELECT DISTINCT BL_WirtschaftsPeriode FROM Agentur_BL_BerechnungsLaeufe " +
                                                                           "WHERE BL_CalcProfile='" & Replace(oPlan.Key, "'", "''") & "' AND BL_Owner = '" & Replace(oPlan.Owner, "'", "''") & "' " +
                                                                           "ORDER BY BL_WirtschaftsPeriode DESC")

                    Do While odr.Read
                        Dim sRunPeriod = odr.GetString(0)
                        If IsNotEmpty(sRunPeriod) AndAlso sRunPeriod.Contains("/") Then
                            Navigator.ExistingDates.Add(MakeDate(sRunPeriod))
                        End If
                    Loop
                End Using
            End If
        Else
            ' Without a term, filtering is switched off, and LoadData then uses the fixed interval
            ' as its period.
            Navigator.EnableInfinityButton = True
            Navigator.FilterEnabled = False
            Navigator.FixedIntervall = oPlan.FieldData("6F807").ValueString
        End If
        ' Stored here so the next call can tell whether the term has changed.
        dex = nCalcTerm
    End Sub

    ''' <summary>
    ''' Validates the checked items and then books transactions for each one into its transaction
    ''' set. If an exception is caught, the function ends without an explicit Return and so returns
    ''' the default False.
    ''' </summary>
    Public Function RunBooking(Progress As clProgressCallback) As Boolean
        Try
            Using mdHourglass.SetHourglass(Nothing)
                Dim arrErrors As New List(Of String)
                Dim arrWarnings As New List(Of String)

                For Each oItem In moRun.CheckedItems
                    ' An item with no values is unchecked without an error. An item that already
                    ' has booked results is unchecked and reported.
                    If oItem.QueryValues(DataBlock) = 0 Then
                        oItem.Checked = False

                    ElseIf oItem.Typ Is Nothing Then
                        arrErrors.Add(_T("Die Aktion kann nicht ausgeführt werden, es sind Fehler bei der Initialisierung aufgetreten." & vbNewLine & "Es wurde kein Abrechnungstyp (Feld/Saldo/Formel) gewählt."))

                    ElseIf oItem.QueryErgebnis(DataBlock) > 0 Then
                        arrErrors.Add(_TF("Bei der Berechnung {0} ({1}|{2}) wurden bereits Werte eingebucht. Die Aktion wird abgebrochen.", oItem.Name, oItem.Key, oItem.Owner))
                        oItem.Checked = False
                        Continue For

                    Else
                        Dim infoMessage As String = ""
                        If Not oItem.CheckBookingRules(DataBlock, infoMessage) Then arrErrors.Add(infoMessage)

                    End If
                Next

                gridCalcItems.Refresh()

                ' Unlike RunAction, this adds the "nothing selected" error even when there are
                ' other errors.
                If moRun.CheckedItems.Count = 0 Then
                    arrErrors.Add(_T("Es wurden keine Berechnungen ausgewählt. Die Aktion wird abgebrochen."))
                End If

                If arrErrors.Count > 0 Then
                    ShowInfo(_T("Berechnungen und Transaktionen"), _T("Die Aktion kann nicht ausgeführt werden, es sind Fehler bei der Initialisierung aufgetreten."), String.Join(vbNewLine, arrErrors.ToArray))
                    Return False
                End If

                If arrWarnings.Count > 0 Then
                    If ShowInfo(_T("Berechnungen und Transaktionen"),
                    _T("Es sind Probleme bei der Initialisierung aufgetreten."),
                    String.Join(vbNewLine, arrWarnings.ToArray),
                    buttons:={_T("Abrechnung durchführen"), _T("Vorgang abbrechen")}) = 2000 Then
                        Return False
                    End If
                End If

                Progress.ProgressMax = moRun.CheckedItems.Count * 100

                For Each oItem In moRun.CheckedItems
                    Progress.Message = _TF("Berechnung {0}/{1}", oItem.Name, oItem.Owner)

                    ' The exchange rate manager is created only once per item and then reused.
                    If oItem.ExchangeRateManager Is Nothing Then oItem.ExchangeRateManager = New clExchangeRateManager(DataBlock, Me)
                    Dim subProgress As clProgressCallback = Progress.SubProgress(100)
                    Dim amount = clFondsCalcMassAction.AddTransactions(DataBlock, subProgress, oItem, True)

                    ' The transaction set is resolved once per item. An existing row is looked up
                    ' by the transaction ID in the owner's "6A" table; otherwise a new set is
                    ' stored.
                    If oItem.TransaktionsSet Is Nothing Then
                        ' Fetch an existing TransactionSet row or add a new one
                        If clFondsTransactionSet.TransactionExists(DataBlock, oItem.TransaktionsID, oItem.Owner) = True Then
                            oItem.TransaktionsSet = New clFondsTransactionSet(DataBlock, DataBlock.QueryRow(New clRowIdentifier(MakeText(DataBlock.GetDomFirst("6A000",
                                          {New String() {"6A800", oItem.TransaktionsID.ToString}})),
                                                                                                    oItem.Owner, "6A"), False))
                        Else
                            oItem.TransaktionsSet = clFondsTransactionSet.StoreTransactionSet(DataBlock,
                                    oItem.TransaktionsID, oItem.Modus, oItem.Owner)
                        End If
                    End If

                    ' Counts the results with a non-zero transaction value; for example, five
                    ' results with two zeros give 3.
                    Dim affectedTransactionCount = oItem.Ergebnis.FindAll(Function(x) x.TransactionValue <> 0).Count
                    oItem.TransaktionsSet.UpdateTransactionSet(oItem.TransaktionsID,
                                                                oItem.Modus, oItem.Owner, affectedTransactionCount, amount, -1, 0)
                    ' grosse variante: alles speichern
                    oItem.TransaktionsSet.Save()
                    oItem.Save()

                    subProgress.Done(True)

                    If Progress.UserTerminated Then Return False
                Next

                Return True
            End Using

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Function

    Private Sub UpdateCount()
        ' All four group boxes follow the first one and are enabled only while at least one row is
        ' checked.
        GroupBox1.Enabled = gridCalcItems.CheckedRows > 0
        GroupBox2.Enabled = GroupBox1.Enabled
        GroupBox3.Enabled = GroupBox1.Enabled
        GroupBox4.Enabled = GroupBox1.Enabled
    End Sub

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        ' moFillBasis is Nothing while the navigator is reconfigured, and it is set again only
        ' just before the navigated event is raised explicitly.
        Dim ro = DataBlock.GetRow(oIdentifier, False, False).Clone()
        moFillBasis = Nothing

        ConfigureNavigator(ro)

        moFillBasis = ro
        Navigator.RaiseNavigatedEvent()
        ' A profile row that is prepared for adding switches the tab control that contains this
        ' form to its second tab.
        If moFillBasis.Status = clRowData.enRowStatus.enPreparedForAdding Then
            FindAncestor(Of TabControl)(Me, 100).SelectedIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' The save session argument is not used; saving is left entirely to the current run.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        moRun.Save()
    End Sub

    ''' <summary>
    ''' The period comes from the navigator's current term when filtering is on, and from the fixed
    ''' interval otherwise, which matches the two modes set up by ConfigureNavigator.
    ''' </summary>
    Private Sub LoadData()
        Dim sPeriod As String = ""
        If Navigator.FilterEnabled Then sPeriod = Navigator.CurrentTerm Else sPeriod = Navigator.FixedIntervall
        Dim oOldRun = moRun

        Using oQuery = New clSQLQueryNew
            For Each oControl In marrLockControls
                oControl.Enabled = True
            Next

            oQuery.From.Table = xtbl.BL.Table
            oQuery.Where.AddSimplePart("6H66F", moFillBasis.Key)
            oQuery.Where.AddSimplePart("6H999", moFillBasis.Owner)
            oQuery.Where.AddSimplePart("6H62B", sPeriod)

            ' An existing run row is loaded as it is. Without one, a new run is preset with
            ' profile, owner and period but is not saved here.
            Dim row = DataBlock.GetDataEngine.GetRowDataFromQuery(oQuery)
            If row IsNot Nothing Then
                moRun = New clFondsCalcRun(DataBlock, row)
            Else
                moRun = New clFondsCalcRun(DataBlock)
                moRun.CalcProfile = moFillBasis.Key
                moRun.Owner = moFillBasis.Owner
                moRun.Period = sPeriod
            End If
        End Using
        ' The check states, selection and scroll position carry over only when the new run has the
        ' same identifier as the old one.
        Dim bSameRun = oOldRun IsNot Nothing AndAlso (oOldRun.Identifier.Compare(moRun.Identifier))

        If moRun.Items.Count <> 0 Then
            If bSameRun Then
                Dim oList As List(Of clFondsCalcItem) = oOldRun.CheckedItems
                For Each oItem In moRun.Items
                    ' Items are matched by Key; an item that was not checked before, or that is
                    ' new, ends up unchecked.
                    Dim o As clFondsCalcItem = oList.Find(Function(x) x.Key = oItem.Key)
                    oItem.Checked = If(o Is Nothing, False, o.Checked)
                Next
            End If
        End If

        Dim ril = gridCalcItems.SelectedIdentifiers
        Dim firsty = gridCalcItems.FirstDisplayedScrollingRowIndex

        gridCalcItems.ColumnConfiguration = Configuration.GetConfig("MainColumns")
        gridCalcItems.DataSource = moRun.Items

        If bSameRun Then
            If ril IsNot Nothing Then gridCalcItems.SelectedIdentifiers = ril
            If gridCalcItems.SelectedRow IsNot Nothing Then gridCalcItems.ScrollToRow(gridCalcItems.SelectedRow.Index)
        End If

        UpdateCount()
        ' Copying from the previous period is offered only while the run has no items, and export
        ' only when it has some.
        btCopyPrevPeriod.Visible = gridCalcItems.RowCount = 0
        btExport.Enabled = gridCalcItems.RowCount > 0

        gridValues.ColumnConfiguration = Configuration.GetConfig("ValuesColumns")
        gridTrans.ColumnConfiguration = Configuration.GetConfig("TransColumns")
        gridShareTrans.ColumnConfiguration = Configuration.GetConfig("ShareTransColumns")
        ' All result grids are emptied, and their contents are left to ShowResults.
        gridValues.DataSource = Nothing
        gridTrans.DataSource = Nothing
        gridShareTrans.DataSource = Nothing
        gridReceipt.DataSource = Nothing
        gridEvents.DataSource = Nothing

        mbBlockUpdates = False

        Call ShowResults()
    End Sub

End Class
