' Creates new records from the data explorer. AddNewRecord picks the prompt text for a table ID,
' hands the ID to a table-specific routine or to AddNewRecordDefault, and turns any exception into
' an error message and a Nothing result. Most routines follow one pattern: call
' NotifyBeforeSelChange, show a creation dialog or wizard, treat a Nothing identifier or one that
' CheckUniqueID still reports as unused as a failed creation, and otherwise select the new row.
' Bank accounts, materials, orders and the generic path instead build an identifier, prepare an
' add-new row in the form's DataBlock through PrepareAddnew, and select it without any save call.
' The wizard-driven person path (without defaults) and the mandator path work on a separate data
' block.
Imports System.Text.RegularExpressions
Imports eAgentur.Net.Tools.TaskDialog

''' <summary>
''' Holds only Shared functions and no fields, so nothing is kept between calls; every routine reads
''' and changes the DataBlock of the explorer form it is given.
''' </summary>
Public Class clAddNewHelper



    ''' <summary>
    ''' Entry point for creating a record of table strTableID; returns the new row's identifier, or
    ''' Nothing on cancel, failed check or exception. oDefaultValues goes only to the routines that
    ''' take it, and strMessage only to the person, event and default routines.
    ''' </summary>
    Public Shared Function AddNewRecord(ByVal DataExplorerForm As frmDataExplorerForm, ByVal strTableID As String, Optional oDefaultValues As clRowData = Nothing) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        Dim tab As ucDataExplorer.ucDataExplorerTab = DataExplorerForm.DataExplorer.GetTab(strTableID)
        Dim strMessage As String = ""
        ' GetTab can yield Nothing when no tab shows this table; then only the fixed per-table
        ' text from GetNewRecordMessageForTableId is used.
        If tab IsNot Nothing Then
            ' Every level of every group is visited and each match overwrites strMessage, so the
            ' last level whose Table equals strTableID wins, even when its NewRecordMessage is
            ' empty.
            For Each aLevelGroup In tab.TabDef.RealLevels
                For Each oLevel In aLevelGroup
                    If oLevel IsNot Nothing AndAlso strTableID = oLevel.Table Then
                        strMessage = oLevel.NewRecordMessage
                    End If
                Next
            Next
        End If


        ' GetNewRecordMessageForTableId returns Nothing for unlisted tables, which is turned into
        ' an empty string here. An empty message matters downstream: for auto-counter keys,
        ' AddNewRecordDefault then computes the key and skips the input dialog.
        If String.IsNullOrEmpty(strMessage) Then
            strMessage = GetNewRecordMessageForTableId(oDataBlock, strTableID)
            If strMessage Is Nothing Then
                strMessage = ""
            End If
        End If

        ' Exceptions from any routine below, such as invalid casts or failed conversions, land in
        ' the Catch, which reports them and lets the function fall through to Return Nothing.
        Try
            Select Case strTableID
                Case "90"
                    Return AddNewReport(DataExplorerForm)
                Case "20"
                    Return AddNewContract(DataExplorerForm, oDefaultValues)
                Case "91"
                    ' The tab definition comes from the active tab, not from the tab looked up
                    ' above; if it is not a clXMLTabDef, DirectCast throws and the Catch reports
                    ' it.
                    Dim xmlDef As frmFrameCustomForms.clXMLTabDef = DirectCast(DataExplorerForm.DataExplorer.ActiveTab.TabDef, frmFrameCustomForms.clXMLTabDef)
                    Return AddNewForm(DataExplorerForm, xmlDef.Type)
                Case "9E"
                    Return AddNewCampaign(DataExplorerForm, oDefaultValues)
                Case "B0"
                    Return AddNewPerson(DataExplorerForm, strMessage, oDefaultValues)
                Case "7C"
                    Return AddNewEvent(DataExplorerForm, strMessage, oDefaultValues)
                Case "21"
                    Return AddNewProduct(DataExplorerForm)
                Case "A0"
                    Return AddNewProcess(DataExplorerForm)
                Case "23"
                    Return AddNewCompany(DataExplorerForm)
                Case "2A"
                    Return AddNewIssuer(DataExplorerForm)
                Case "P0"
                    Return AddNewPlan(DataExplorerForm)
                Case "I0"
                    Return AddNewTimeSeries(DataExplorerForm, oDefaultValues)
                Case "B2"
                    Return AddNewBankAccount(DataExplorerForm, oDefaultValues)
                Case "8E"
                    Return AddNewMaterial(DataExplorerForm)
                Case "8F"
                    Return AddNewOrder(DataExplorerForm)
                Case "H0"
                    Return AddNewMandator(DataExplorerForm)
                Case "7S"
                    Return AddNewCaseType(DataExplorerForm)
                Case "07"
                    Return AddNewCity(DataExplorerForm)
                Case "02"
                    Return AddNewTaxOffice(DataExplorerForm)
                Case "J1"
                    Return AddNewAgreement(DataExplorerForm)
                Case "L6"
                    Return AddNewICTAgreement(DataExplorerForm)
                Case "R7"
                    Return AddNewRisk(DataExplorerForm, oDefaultValues)
                Case "S3"
                    Return AddNewThreshold(DataExplorerForm)
                Case "29"
                    Return AddNewProductTariff(DataExplorerForm)
                ' Any table ID without its own routine, such as 10 or 50, which only have prompt
                ' texts, goes through the generic prompt-or-counter logic.
                Case Else
                    Return AddNewRecordDefault(DataExplorerForm, strTableID, strMessage, oDefaultValues)
            End Select
        Catch ex As Exception
            ShowError(ex, _T("Der Datensatz konnte nicht erzeugt werden"))
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' True for exactly B2, 8F and 8E, the three IDs whose routines (AddNewBankAccount,
    ''' AddNewOrder, AddNewMaterial) take the key from CounterValue without asking; every other ID,
    ''' Nothing included, gives False.
    ''' </summary>
    Public Shared Function TableCanUseAutoCounter(strTableID As String) As Boolean
        If strTableID = "B2" OrElse strTableID = "8F" OrElse strTableID = "8E" Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Two modes. Without default values, a dialog creates the campaign and the result is checked
    ''' against the database. With default values, the given row itself becomes the new campaign: it
    ''' gets an auto-counter key and the default owner, and it is placed into the DataBlock unsaved.
    ''' </summary>
    Private Shared Function AddNewCampaign(ByVal oDataExplorerForm As frmDataExplorerForm, ByVal oDefaultValues As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = oDataExplorerForm.DataBlock

        oDataExplorerForm.DataExplorer.NotifyBeforeSelChange()
        Dim oRowID As clRowIdentifier = Nothing
        Dim bShowMessage As Boolean
        If oDefaultValues Is Nothing Then
            ' oDefaultValues is always Nothing in this branch, so the dialog starts without
            ' defaults.
            Dim frmNewCampaign As New frmNewCampaign(oDataBlock, oDefaultValues)
            If frmNewCampaign.ShowInputBox = DialogResult.OK Then
                oRowID = frmNewCampaign.AddCampaign
                ' CheckUniqueID returning True means no stored row has this identifier, so the
                ' dialog did not persist the campaign; that result and a Nothing identifier both
                ' count as failure and lead to the warning below.
                If oRowID Is Nothing OrElse
                    oDataBlock.GetDataEngine().CheckUniqueID(oRowID) = True Then
                    oRowID = Nothing
                End If
                ' The campaign saved by the dialog is selected with the flag False, and the
                ' unsaved default-values row with True.
                bShowMessage = False
            Else
                Return Nothing
            End If
        Else
            ' Identifier is read only after the key and owner are set, so it carries the new
            ' auto-counter key.
            oDefaultValues.SetAutoCounterKey(xtbl.KP.Table, oDataExplorerForm.DataBlock)
            oDefaultValues.SetFieldData("9E999", xtbl.KP.Table.DefaultOwner)
            oRowID = oDefaultValues.Identifier
            ' Replaces whatever row the form's DataBlock held for the KP table with this one; no
            ' save happens in this routine.
            oDataBlock.Rows(xtbl.KP.Table) = oDefaultValues
            bShowMessage = True
        End If

        If oRowID Is Nothing Then
            ShowInfo(oDataExplorerForm, _T("Kampagnenanlage fehlgeschlagen"), _T("Fehler: Die Kampagne konnte nicht angelegt werden!"), Nothing, Nothing, Nothing, TaskDialogIcon.Warning)
            Return Nothing
        End If

        oDataExplorerForm.DataExplorer.SelectItem(oRowID, bShowMessage)

        Return oRowID

    End Function

    ''' <summary>
    ''' With a default row, the person is copied through the generic path. Otherwise a full-record
    ''' wizard runs on a separate data block, saves the person together with any bank or B3 rows
    ''' entered with it in one bulk, and offers to start a contract quick record for the new person.
    ''' </summary>
    Private Shared Function AddNewPerson(ByVal oDataExplorerForm As frmDataExplorerForm, ByVal strMessage As String, ByVal oDefaultPersonRow As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = oDataExplorerForm.DataBlock


        '************************************************************
        'Codeänderung, 17.08.2009
        'Bug 1013: Check for Selection
        '************************************************************
        oDataExplorerForm.DataExplorer.NotifyBeforeSelChange()


        If Not oDefaultPersonRow Is Nothing Then
            ' The clone gets a key from the AD auto counter rather than the source's key. It is
            ' selected first and then handed to AddNewRecordDefault as its default values.
            Dim oNewPersonRow As clRowData = oDefaultPersonRow.CloneForAddNew(oDataBlock.GetNewRowWithAutocounter(xtbl.AD.Table).Key)
            oDataExplorerForm.DataExplorer.SelectItem(oNewPersonRow.Identifier)
            ' If strMessage is empty and the AD key field is an auto counter, AddNewRecordDefault
            ' keeps the clone's key when CheckUniqueID reports it unused; otherwise it draws a new
            ' counter value or asks in its dialog.
            AddNewPerson = AddNewRecordDefault(oDataExplorerForm, oNewPersonRow.TableID, strMessage, oNewPersonRow)
        Else

            '3.33.2.2
            'Optionen für Personen-Schnellerfassung werden auch bei der QuickRecord-Variante berücksichtigt
            'FillPersonWizardDataBlock damit die Option InfoTel korrekt befüllt wird
            Dim sWizardID As String = "Main_WizardFullRecordPerson"
            Dim oRowID As clRowIdentifier = Nothing

            Try

                ' The wizard works on its own data block rather than the form's, so cancelling it
                ' leaves the form's DataBlock untouched.
                Dim oDataBlockWizard As clDataBlock = oDataBlock.GetDataEngine.GetNewDataBlock("frmMain:AddNewPerson")
                mdQuickRecord.FillPersonWizardDataBlock(oDataBlockWizard)
                Dim oRowObjectsBulk As New clRowObjectsBulk

                Using oWizard As New frmWizard(oDataBlockWizard, sWizardID)
                    If oWizard.ShowAndFill() = DialogResult.OK Then
                        Dim oAD = oDataBlockWizard.Rows(xtbl.AD.Table)
                        ' A key equal to NewPerson is treated as a placeholder and replaced by an
                        ' AD counter value before the loop, because the bank and B3 rows below
                        ' copy oAD.Key into their link fields.
                        If oAD.Key.Equals("NewPerson") Then
                            oAD.SetAutoCounterKey(xtbl.AD.Table, oDataBlockWizard)
                        End If
                        ' Keys are assigned in the Select Case before the IsEmpty test at the end
                        ' of the same iteration, so a row that just received a key is tested again
                        ' by that check in this pass.
                        For Each oRow In oDataBlockWizard.Rows.Values
                            Select Case oRow.TableID
                                Case "B2"
                                    ' An empty B2 row only becomes a bank account when B2802 or
                                    ' B2805 holds text; it then gets a KV counter key and is
                                    ' linked to the person through B26B0. Empty rows without these
                                    ' values are not queued.
                                    If oRow.IsEmpty() AndAlso
                                        (IsNotEmpty(oRow.FieldData("B2802").ValueString) OrElse
                                        IsNotEmpty(oRow.FieldData("B2805").ValueString)) Then
                                        oRow.SetAutoCounterKey(xtbl.KV.Table, oDataBlockWizard)
                                        oRow.SetFieldData("B26B0", oAD.Key)

                                    End If
                                Case "B3"
                                    ' Same rule for B3 rows with field B3800: they get an LE
                                    ' counter key and a link to the person through B36B0.
                                    If oRow.IsEmpty() Then
                                        If IsNotEmpty(oRow.FieldData("B3800").ValueString) Then
                                            oRow.SetAutoCounterKey(xtbl.LE.Table, oDataBlockWizard)
                                            oRow.SetFieldData("B36B0", oAD.Key)
                                        End If
                                    End If
                            End Select
                            ' Only non-empty rows still marked enPreparedForAdding are queued; the
                            ' Save after the loop writes all queued rows together.
                            If oRow.IsEmpty() = False AndAlso oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                                oRow.SaveBulk(oRowObjectsBulk)
                            End If
                        Next
                        oRowObjectsBulk.Save(oDataBlockWizard)
                        ' The identifier comes from the wizard's block; the form's DataBlock was
                        ' never given the new person.
                        oRowID = oDataBlockWizard.GetRow(xtbl.AD.Table).Identifier

                        'falls bereits bei der Anlage ein Vertrag mit der neu angelegten Person verknüpft werden soll:
                        If oRowID Is Nothing OrElse
                            oDataBlock.GetDataEngine().CheckUniqueID(oRowID) = True Then

                            ShowError(_T("Fehler: Die Person konnte nicht angelegt werden!"))
                        Else
                            ' Ja returns 1000 and Nein 10000; only 1000 calls NewQuickRecord, with
                            ' a one-element list holding the saved person row.
                            If ShowInfo(Nothing, _T("Schnellerfassung"), _T("Wollen Sie für die soeben erfasste Person einen neuen Vertrag erfassen?"), Nothing, Nothing,
                                          New String() {_Option(_T("Ja"), 1000), _Option(_T("Nein"), 10000)},
                                TaskDialogIcon.Information, False) = 1000 Then

                                Dim oContrList As New List(Of clRowData)
                                oContrList.Add(oDataBlockWizard.GetRow(xtbl.AD.Table))
                                NewQuickRecord(oDataExplorerForm, oContrList)
                            End If


                            oDataExplorerForm.DataExplorer.SelectItem(oRowID)
                        End If
                    End If
                End Using

            Catch ex As Exception
                ' Errors are shown and logged here instead of reaching AddNewRecord's handler. The
                ' function then returns whatever oRowID held, which is Nothing if the failure came
                ' before the identifier was read.
                ShowError(ex, _T("Fehler bei der Personenerfassung"))
                LogException("frmMain => AddNewPerson.", ex)
            End Try

            AddNewPerson = oRowID
        End If

    End Function

    ''' <summary>
    ''' The dialog's AddCaseType creates the row; a Nothing identifier, or one CheckUniqueID still
    ''' reports as unused, is shown as an error and turned into Nothing.
    ''' </summary>
    Private Shared Function AddNewCaseType(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock


        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()


        Dim objNewCaseType1 As New frmNewCaseType(oDataBlock)

        If objNewCaseType1.ShowInputBox = DialogResult.OK Then
            Dim objRowIdentifier As clRowIdentifier = objNewCaseType1.AddCaseType

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowError(_T("Fehler: Die Vorgangsart konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)
            Return objRowIdentifier
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' No dialog and no save: the key is computed from a query, and the identifier, with the OR
    ''' table's default owner, is only selected with the flag True.
    ''' </summary>
    Private Shared Function AddNewCity(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        ' The query applies GROUPFUNC_DOMMax to 07000 over rows whose 07999 equals the default
        ' owner, and the result is raised to at least Settings.DBProps.CounterStartT07ID. Example:
        ' a setting of 5000 with a query result of 120 gives key 5000; a result of 7300 gives
        ' 7300.
        Dim oQuery As New clSQLQueryNew(xtbl.OR.Table, enSqlFlags.None)
        oQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("07000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax))
        oQuery.Where.AddSimplePart("07999", xtbl.OR.Table.DefaultOwner)

        Dim oRowID As New clRowIdentifier(Max(Settings.DBProps.CounterStartT07ID.Value, oDataBlock.GetDataEngine.GetIntFromQuery(oQuery, False)), xtbl.OR.Table.DefaultOwner, "07")

        DataExplorerForm.DataExplorer.SelectItem(oRowID, True)

        Return oRowID
    End Function

    ''' <summary>
    ''' AddTaxOffice receives the explorer form; its result is checked the usual way, with Nothing
    ''' and still-unused identifiers reported as failure.
    ''' </summary>
    Private Shared Function AddNewTaxOffice(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim objNewTaxOffice As New frmNewTaxOffice(oDataBlock)

        If objNewTaxOffice.ShowInputBox = DialogResult.OK Then
            Dim objRowIdentifier As clRowIdentifier = objNewTaxOffice.AddTaxOffice(DataExplorerForm)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowError(_T("Fehler: Das Finanzamt konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Prepares two rows up front: an AG agreement and an AI row linking it to a mandator. The link
    ''' row is filled after the first dialog, the agreement row is put into the DataBlock for the
    ''' wizard, and only the link row is saved here once the wizard returns OK. The function always
    ''' returns Nothing; the new agreement is only selected.
    ''' </summary>
    Private Shared Function AddNewAgreement(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim NewAgreement = clRowData.GetRowForAddNew(oDataBlock, xtbl.AG.Table)
        Dim NewAgreementIssuer = clRowData.GetRowForAddNew(oDataBlock, xtbl.AI.Table)

        Dim objNewAgreement As New frmNewAgreement(oDataBlock)

        If objNewAgreement.ShowInputBox = DialogResult.OK Then
            ' The link row gets the agreement key and the mandator chosen in the dialog before the
            ' wizard runs, so neither depends on wizard input.
            NewAgreementIssuer.SetFieldData("J06J1", NewAgreement.Key)
            NewAgreementIssuer.SetFieldData("J06H0", objNewAgreement.GetMandatorEntry())
            ' AddOrSet replaces any AG row already in the DataBlock, so the wizard built on this
            ' block works with the new agreement.
            oDataBlock.Rows.AddOrSet(xtbl.AG.Table, NewAgreement)

            Dim oArgreementWiz As New frmWizard(oDataBlock, "Main_WizardAgreements")
            If oArgreementWiz.ShowDialogWithPos() = DialogResult.OK Then
                ' The type is read from the DataBlock's AG row after the wizard, so it reflects
                ' wizard input; only the exact text IKT-Vertrag sets J0800 on the link row.
                If oDataBlock.GetRow(xtbl.AG.Table).FieldData("J1811").ValueString = "IKT-Vertrag" Then
                    NewAgreementIssuer.SetFieldData("J0800", "Nutzer/Auftraggeber")
                End If
                NewAgreementIssuer.Save(oDataBlock)
                DataExplorerForm.DataExplorer.SelectItem(NewAgreement)
            End If

        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Creates a DA row, derives the L6817 value from its key field L6000, and shows a custom form
    ''' dialog bound to the row. On OK, it copies the form's field data into the row and saves it.
    ''' The function always returns Nothing.
    ''' </summary>
    Private Shared Function AddNewICTAgreement(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock

        Dim NewAgreement = clRowData.GetRowForAddNew(oDataBlock, xtbl.DA.Table)
        ' The pattern drops one leading capital letter and any zeros after it; text that does not
        ' match comes back unchanged. CInt then reads the rest as hexadecimal through the &H
        ' prefix. Example: A0012 gives 12, hex 12 is 18, so L6817 becomes F18. A remainder that is
        ' not valid hexadecimal throws, and AddNewRecord's Catch reports it.
        Dim strControlNumber = Regex.Replace(NewAgreement.FieldData("L6000").Text, "^[A-Z]0*(\w+)", "$1") ' -> A02533A1B1F7220 -> 1B1F7220
        NewAgreement.SetFieldData("L6817", "F" & CInt("&H" & strControlNumber))
        Dim objNewICTAgreement As New frmCustomFormDialog(oDataBlock, "DORAAgreement_AddNew", _T("Erstellung eines IKT-Dienstleistungsvertrages"), "", True, False)
        ' The row is placed in the DataBlock before the dialog is shown, and it stays there
        ' unsaved if the dialog is cancelled.
        oDataBlock.Rows.Item(NewAgreement.Table) = NewAgreement
        If objNewICTAgreement.ShowAndFill(NewAgreement) = DialogResult.OK Then
            ' Values entered in the form are copied onto the row before Save, so the saved row
            ' holds both the derived L6817 and the user's input.
            NewAgreement.SetFieldData(objNewICTAgreement.GetFieldData)
            NewAgreement.Save(oDataBlock)

            DataExplorerForm.DataExplorer.SelectItem(NewAgreement)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same dialog-then-verify pattern: AddProcess creates the row, and Nothing or a still-unused
    ''' identifier is reported as failure.
    ''' </summary>
    Private Shared Function AddNewProcess(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()


        Dim objNewProcess As New frmNewProcess(oDataBlock)

        If objNewProcess.ShowInputBox = DialogResult.OK Then

            Dim objRowIdentifier As clRowIdentifier = objNewProcess.AddProcess

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowError(_T("Fehler: Der Prozess konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Copying an event (default row given) saves the copy at once, optionally with its TOP rows.
    ''' Creating a new event either falls back to the generic path or uses the identifier produced
    ''' by the event wizard.
    ''' </summary>
    Private Shared Function AddNewEvent(ByVal DataExplorerForm As frmDataExplorerForm, ByVal strMessage As String, ByVal oDefaultEventRow As clRowData) As clRowIdentifier

        If Not oDefaultEventRow Is Nothing Then
            ' 1000 copies the TOPs too, 2000 copies only the event, and 3000 cancels before
            ' anything is created.
            Dim nTOPs = ShowInfo(DataExplorerForm, _T("Veranstaltung kopieren"), _T("Möchten Sie die TOPs mitkopieren?"), Nothing, Nothing,
                           New String() {_Option("Ja", 1000), _Option("Nein", 2000), _Option("Abbrechen", 3000)}, TaskDialogIcon.Information, False)

            If nTOPs = 3000 Then Return Nothing

            ' The copy gets a fresh VA counter key, and its 7C001 text gets the suffix (KOPIE), so
            ' Sommerfest becomes Sommerfest (KOPIE). The copy is saved before any TOP is cloned.
            Dim oNewEventRow As clRowData = oDefaultEventRow.CloneForAddNew(DataExplorerForm.DataBlock.GetNewRowWithAutocounter(xtbl.VA.Table).Key)
            oNewEventRow.SetFieldData("7C001", oNewEventRow.FieldData("7C001").ValueString & " (KOPIE)")
            oNewEventRow.Save(DataExplorerForm.DataBlock)

            If nTOPs = 1000 Then
                ' TOPs are found through their link field 7G67C, which points at the source event.
                ' Each clone gets its own TP counter key, is relinked to the copy's key and
                ' queued, and one bulk Save writes them all. For an event without TOPs the loop
                ' does nothing.
                Dim oSQL = New clSQLQueryNew(xtbl.TP.Table, enSqlFlags.None)
                oSQL.Where.AddSimplePart("7G67C", oDefaultEventRow.Key)
                Dim oTOPs = oSQL.GetRowDataList(DataExplorerForm.DataBlock)
                Dim oRowObjectsBulk As New clRowObjectsBulk

                For Each oTOP In oTOPs
                    Dim oNewTOP = oTOP.CloneForAddNew(DataExplorerForm.DataBlock.GetNewRowWithAutocounter(xtbl.TP.Table).Key)
                    oNewTOP.SetFieldData("7G67C", oNewEventRow.Key)
                    oNewTOP.SaveBulk(oRowObjectsBulk)
                Next

                oRowObjectsBulk.Save(DataExplorerForm.DataBlock)
            End If

            DataExplorerForm.DataExplorer.SelectItem(oNewEventRow.Identifier)
            Return oNewEventRow.Identifier
        End If

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock


        '************************************************************
        'Codeänderung, 17.08.2009
        'Bug 1013: Check for Selection
        '************************************************************
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()


        Dim objNewEvent As New frmNewEvent(oDataBlock)
        ' OK without the wizard option defers to AddNewRecordDefault with table 7C, passing
        ' oDefaultEventRow, which is always Nothing on this path.
        Dim bShowMessage As Boolean = (objNewEvent.ShowInputBox = DialogResult.OK)

        If bShowMessage AndAlso objNewEvent.Wizard = False Then
            Return AddNewRecordDefault(DataExplorerForm, "7C", strMessage, oDefaultEventRow)
        ElseIf bShowMessage AndAlso objNewEvent.Wizard = True AndAlso objNewEvent.WizardFlowOk Then
            If (objNewEvent.RowIdentifier Is Nothing) OrElse
                            (oDataBlock.GetDataEngine().CheckUniqueID(objNewEvent.RowIdentifier) = True) Then

                ShowError("Fehler: Die Veranstaltung konnte nicht angelegt werden !")
                Return Nothing
            End If


            DataExplorerForm.DataExplorer.SelectItem(objNewEvent.RowIdentifier)
            Return objNewEvent.RowIdentifier

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The dialog only gathers parameters, and clProductCreateService.AddProduct does the creation;
    ''' failure is reported through ShowHint rather than ShowError.
    ''' </summary>
    Private Shared Function AddNewProduct(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()


        Dim objNewProduct As New frmNewProduct(oDataBlock)
        If objNewProduct.ShowInputBox = DialogResult.OK Then

            Dim objCreateParameters As clProductCreateService.clProductCreateParameters = objNewProduct.GetParameters()

            Dim objRowIdentifier As clRowIdentifier = clProductCreateService.AddProduct(DataExplorerForm,
              oDataBlock, objCreateParameters)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowHint(_T("Fehler: Das Produkt konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same split as for products: the dialog yields parameters, and
    ''' clIssuerCreateService.AddIssuer creates the row, which is then verified.
    ''' </summary>
    Private Shared Function AddNewIssuer(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock

        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim objNewIssuer As New frmNewIssuer(oDataBlock)
        If objNewIssuer.ShowInputBox = DialogResult.OK Then

            Dim objCreateParameters As clIssuerCreateService.clIssuerCreateParameters = objNewIssuer.GetParameters()

            Dim objRowIdentifier As clRowIdentifier = clIssuerCreateService.AddIssuer(DataExplorerForm,
              oDataBlock, objCreateParameters)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowHint(_T("Fehler: Die Gesellschaft konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier

        Else

            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' The dialog is opened with the type held in DataBlock field 91802, converted to
    ''' clCustomForm.enCFType. On success the identifier is returned without a SelectItem call here.
    ''' </summary>
    Private Shared Function AddNewForm(ByVal DataExplorerForm As frmDataExplorerForm, ByVal strType As String) As clRowIdentifier
        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock

        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim objNewCustomForm1 As New frmNewCustomForm(oDataBlock)

        If objNewCustomForm1.ShowInputBox(CType(oDataBlock("91802").ValueInteger, clCustomForm.enCFType)) = DialogResult.OK Then
            Dim objRowIdentifier As clRowIdentifier = objNewCustomForm1.AddForm

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                MsgBox(_T("Fehler: Die Oberfläche konnte nicht angelegt werden!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation)
            Else
                Return objRowIdentifier
            End If
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' When the explorer form is a frmMandatorManagementDataExplorerForm, the dialog is locked to a
    ''' metareport in that form's MetaReportsGroup before it is shown; otherwise it opens unchanged.
    ''' </summary>
    Private Shared Function AddNewReport(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim frmNewReport As New frmNewReport(oDataBlock)

        If TypeOf DataExplorerForm Is frmMandatorManagementDataExplorerForm Then
            ' The type and query choices are preset and their groups disabled; the category
            ' controls and option tabs are disabled after the category handling below.
            frmNewReport.radioMetareport.Checked = True
            frmNewReport.groupType.Enabled = False
            frmNewReport.radioOther.Checked = True
            frmNewReport.groupQuery.Enabled = False
            Dim strMetaCategory As String = DirectCast(DataExplorerForm, frmMandatorManagementDataExplorerForm).MetaReportsGroup
            ' This runs only when the DataBlock's 97000 is empty or names another category. A
            ' DOMCount of zero means no category with the group's name exists, so the dialog is
            ' preset to create one under that fixed name. Otherwise the existing category row is
            ' selected in the explorer with the flag False.
            If oDataBlock("97000").Empty OrElse oDataBlock("97000").ValueString <> strMetaCategory Then
                If MakeInt(oDataBlock.GetDom("97000", enDOMFunction.DOMCount, {New String() {"97000", strMetaCategory}})) = 0 Then
                    frmNewReport.chkNewCategory.Checked = True
                    frmNewReport.txtNewCategory.Text = strMetaCategory
                    frmNewReport.txtNewCategory.Enabled = False
                Else
                    DataExplorerForm.DataExplorer.SelectItem(New clRowIdentifier(strMetaCategory, xtbl.RG.Table), False)
                End If
            End If
            frmNewReport.cboCategory.Enabled = False
            frmNewReport.chkNewCategory.Enabled = False
            frmNewReport.tcOptions.Enabled = False
        End If
        If frmNewReport.ShowInputBox = DialogResult.OK Then
            Dim objRowIdentifier As clRowIdentifier = frmNewReport.AddReport()

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowError(_T("Fehler: Der Bericht konnte nicht angelegt werden!"))
            Else
                DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)
                Return objRowIdentifier
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' First makes sure the DataBlock holds a customer: if 10000 is empty, it looks up customers of
    ''' the current person and stops unless exactly one is found and confirmed. Then either the
    ''' generic path runs, or frmNewContract supplies the identifier, the row is prepared under the
    ''' right parent, and selected default fields are copied in.
    ''' </summary>
    Private Shared Function AddNewContract(ByVal DataExplorerForm As frmDataExplorerForm, ByVal oDefaultValues As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock

        ' bUseWizard is decided here but acted on only after the customer check, so the generic
        ' path also goes through that check.
        Dim bUseWizard As Boolean = Not IsDefaultForm(GetCustomForm(oDataBlock, "NewRecord_20").XML)

        '2025-02-27 #37948
        'die Standardvorlage für neue Verträge wird nun immer verwendet, wenn man einen neuen Vertrag für eine Person anlegt
        'und diese Person über keinen Kunden verfügt
        'außerdem Assistenten-Neuanlage, wenn mehr als ein Kunde zur Anlageperson passt
        'daher dieser eigene code-block

        If IsNothing(oDataBlock.GetFieldData("10000")) Then
            ' Without a customer, a lookup is only possible when the active tab includes table 10;
            ' otherwise the user is warned and nothing is created.
            If DataExplorerForm.DataExplorer.ActiveTab.TabDef.Tables().Contains("10") Then
                Dim strAdressID As String = MakeText(oDataBlock.GetFieldData("B0000"))
                ' An empty B0000 skips the lookup, and creation continues with no customer loaded.
                If IsNotEmpty(strAdressID) Then
                    Dim objListQuery As New clSQLQueryNew(xtbl.KU.Table, enSqlFlags.None)
                    objListQuery.Fields.Add("10000")
                    objListQuery.Where.AddSimplePart("106B0", strAdressID)
                    ' GetListFromQuery yields a two-dimensional array; since only 10000 is
                    ' queried, Length equals the number of values found. Nothing and zero both end
                    ' with the no-customer message, and more than one asks the user to select the
                    ' customer first.
                    Dim aKunden = oDataBlock.GetDataEngine.GetListFromQuery(objListQuery, False)

                    If aKunden Is Nothing Then

                        ShowInfo(DataExplorerForm, _T("Kein Kunde vorhanden"),
                                    _TF("Für die Adresse {0} {1} ist kein Kundendatensatz vorhanden!", strAdressID, oDataBlock.GetFieldData("B0890")),,,,
                                    TaskDialogIcon.Information)
                        Return Nothing
                    ElseIf aKunden.Length > 1 Then
                        ShowInfo(DataExplorerForm, _T("Mehrere Kunden vorhanden"),
                                    _TF("Mehrere Kunden für die Adresse {0} {1} vorhanden!" + vbCrLf + "Bitte selektieren Sie den Kunden für den Vertrag", strAdressID, oDataBlock.GetFieldData("B0890")),,,,
                                    TaskDialogIcon.Information)
                        Return Nothing
                    ElseIf aKunden.Length = 1 Then

                        ' Only a result of 1000 continues; any other answer stops without creating
                        ' a contract.
                        If ShowInfo(DataExplorerForm, _T("Kunde gefunden"),
                                        _TF("Soll der Kunde {0} zur Person {1} {2} für den Vertrag verwendet werden?", aKunden(0, 0), strAdressID, oDataBlock.GetFieldData("B0890")), Nothing, Nothing,
                                        {_T("Ja"), _T("Nein")},
                                        TaskDialogIcon.Information, False) <> 1000 Then

                            Return Nothing
                        Else
                            ' GetRow loads the chosen KU row into the DataBlock. Its return value
                            ' is dropped here, and the row is read back through
                            ' GetRow(xtbl.KU.Table) when the contract is prepared under a person.
                            oDataBlock.GetRow(New clRowIdentifier(MakeText(aKunden(0, 0)), xtbl.KU.Table))
                        End If
                    Else

                        ShowInfo(DataExplorerForm, _T("Kein Kunde vorhanden"),
                                     _TF("Für die Adresse {0} {1} ist kein Kundendatensatz vorhanden!", strAdressID, oDataBlock.GetFieldData("B0890")),,,,
                                     TaskDialogIcon.Information)
                        Return Nothing
                    End If
                End If
            Else
                ShowInfo(DataExplorerForm, _T("Kein Kunde gewählt"), _T("Es wurde kein Kunde für den Vertrag ausgewählt !"),,,, TaskDialogIcon.Warning)

                Return Nothing
            End If
        End If
        If bUseWizard Then
            Return AddNewRecordDefault(DataExplorerForm, "20", Nothing, Nothing)
        End If

        Dim objNewContract As New frmNewContract(oDataBlock)
        Dim objRowIdentifier As clRowIdentifier = Nothing

        ' A missing product (Nothing identifier) and an empty number both stop with a message, so
        ' only a complete identifier reaches SwitchTab.
        If objNewContract.ShowInputBox = DialogResult.OK Then

            If objNewContract.RowIdentifier Is Nothing Then

                MsgBox(_T("Es wurde kein Produkt ausgewählt!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                Return Nothing
            ElseIf String.IsNullOrEmpty(objNewContract.RowIdentifier.Key) Then
                MsgBox(_T("Es wurde keine Nummer angegeben !"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                Return Nothing

            End If
            objRowIdentifier = objNewContract.RowIdentifier

        Else
            Return Nothing
        End If

        ' SwitchTab comes first because PrepareAddnew below takes its parent from the root item of
        ' the now active tab.
        DataExplorerForm.DataExplorer.SwitchTab(objRowIdentifier.Table.TableID)

        '#17280, IVG-Versicherer werden zugeordnet 04.02.2024
        If DataExplorerForm.DataExplorer.ActiveTab.SelectedRootLevelItem.TableID = "B0" Then
            oDataBlock.GetDataEngine.PrepareAddnew(oDataBlock, objRowIdentifier, oDataBlock.GetRow(xtbl.KU.Table))
        Else
            oDataBlock.GetDataEngine.PrepareAddnew(oDataBlock, objRowIdentifier, DataExplorerForm.DataExplorer.ActiveTab.SelectedRootLevelItem)
        End If

        ' 20003 receives the owner from the dialog's identifier, and 20629 receives the tariff
        ' only when one was chosen.
        oDataBlock.SetFieldData("20003", objRowIdentifier.Owner)
        If Not String.IsNullOrEmpty(objNewContract.Tarif) Then
            oDataBlock.SetFieldData("20629", objNewContract.Tarif)
        End If

        ' Default values are copied selectively: special fields never, reference fields only when
        ' they are 20650, 20811 or 20750, and all other fields always.
        If Not oDefaultValues Is Nothing Then
            For Each FieldData In oDefaultValues.ToFieldDataArray
                If FieldData.Field.IsSpecialField Then Continue For
                If FieldData.Field.IsReferenceField Then
                    If Not IsOneOf(FieldData.FieldID, "20650", "20811", "20750") Then
                        Continue For
                    End If
                End If
                oDataBlock.SetFieldData(FieldData)
            Next
        End If

        ' The row is selected with the flag True and RaiseChanged is raised for its table, as in
        ' the other prepare-and-select paths.
        DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier, True)
        DataExplorerForm.DataExplorer.RaiseChanged(DataExplorerForm, objRowIdentifier.TableID)


        Return objRowIdentifier


    End Function

    ''' <summary>
    ''' The dialog yields parameters, and clDistributorCreateService.AddDistributor creates the row;
    ''' failure is reported by ShowHint.
    ''' </summary>
    Private Shared Function AddNewCompany(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock


        '************************************************************
        'Codeänderung, 17.08.2009
        'Bug 1013: Check for Selection
        '************************************************************
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()


        Dim objNewCompany As New frmNewDistributor(oDataBlock)

        If objNewCompany.ShowInputBox = DialogResult.OK Then

            Dim objCreateParameters As clDistributorCreateService.clDistributorCreateParameters = objNewCompany.GetParameters()

            Dim objRowIdentifier As clRowIdentifier = clDistributorCreateService.AddDistributor(DataExplorerForm, oDataBlock, objCreateParameters)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowHint(_T("Fehler: Die Abrechnungsfirma konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Two paths depend on the DataBlock's Q2000 value. When it is set, plan rows are created
    ''' directly through clReporting.AddNewPlanRow after a product prompt, with the row set chosen
    ''' by the running main form's Token. When it is empty, frmNewPlan creates the definition.
    ''' </summary>
    Private Shared Function AddNewPlan(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock

        Dim oNewRowID As New clRowIdentifier()
        ' strProduct (from Q2000) and strProdukt (picked in the dialog) differ: the first decides
        ' the path and is the last argument in the Case Else, while the second is passed to every
        ' AddNewPlanRow call.
        Dim strProduct = oDataBlock("Q2000").ValueString
        Dim strToken As String = String.Empty 'Meldung für Zeilenaufteilung
        ' Token stays empty unless the running main form is a frmFrameMeldungen, and an empty
        ' token falls into Case Else.
        If TypeOf GetRunningMainForm() Is frmFrameMeldungen Then
            strToken = DirectCast(GetRunningMainForm(), frmFrameMeldungen).Token
        End If
        If IsNotEmpty(strProduct) Then
            Dim strProdukt = frmComboBoxBox.AskProduct(oDataBlock, Nothing, "")
            If IsEmpty(strProdukt) Then Return Nothing
            Select Case strToken
                Case "FSAK"
                    Dim oQueryFSAK = New clSQLQueryNew(xtbl.PL.Table, enSqlFlags.None)
                    oQueryFSAK.Fields.Add(New clSQLQueryNew.clGroupFunctionField("P0000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                    oQueryFSAK.Where.AddSimplePart("P06Q2", "FSAK")
                    ' A True result from GetBoolFromQuery, read through MakeBool, means an FSAK
                    ' definition already exists, so a second one is refused.
                    Dim nFSAK = MakeBool(DataExplorerForm.DataBlock.DataEngine.GetBoolFromQuery(oQueryFSAK, False))
                    If nFSAK Then
                        ShowInfo(DataExplorerForm, _T("Definition anlegen nicht möglich"), _TF("Für die {0}-Meldung darf es nur eine Definition geben.", "FSAK"), Nothing, Nothing, Nothing, TaskDialogIcon.Information)
                        Return Nothing
                    End If
                    oNewRowID = clReporting.AddNewPlanRow(oDataBlock, strProdukt, "FSAK")
                ' InvV creates two definitions and AWS four; only the identifier of the first one
                ' is kept for selection.
                Case "InvV"
                    'Ursprungs-Definition
                    oNewRowID = clReporting.AddNewPlanRow(oDataBlock, strProdukt, "InvV_10390")
                    'Änderungs-Definition
                    clReporting.AddNewPlanRow(oDataBlock, strProdukt, "InvV_10391")
                Case "AWS"
                    oNewRowID = clReporting.AddNewPlanRow(oDataBlock, strProdukt, "AWS_K3")
                    clReporting.AddNewPlanRow(oDataBlock, strProdukt, "AWS_K4")
                    clReporting.AddNewPlanRow(oDataBlock, strProdukt, "AWS_Fehl_K3")
                    clReporting.AddNewPlanRow(oDataBlock, strProdukt, "AWS_Fehl_K4")
                Case Else
                    oNewRowID = clReporting.AddNewPlanRow(oDataBlock, strProdukt, strProduct)
            End Select

            ' The tree search is cleared before the new row is selected. This branch then reaches
            ' the final Return Nothing, so the caller receives Nothing here.
            DataExplorerForm.DataExplorer.ActiveTab.FilterTree.Search("", False)
            DataExplorerForm.DataExplorer.SelectItem(oNewRowID, True)
            DataExplorerForm.DataExplorer.RaiseChanged(DataExplorerForm, "P0")

        Else
            DataExplorerForm.DataExplorer.NotifyBeforeSelChange()
            Dim objNewPlan As New frmNewPlan(oDataBlock)
            If objNewPlan.ShowInputBox = DialogResult.OK Then

                Dim oDefinitionRowIdentifier As clRowIdentifier = objNewPlan.AddPlan

                ' The identifier is returned even after the failure hint; Nothing comes back only
                ' when AddPlan returned Nothing or the dialog was cancelled.
                If oDefinitionRowIdentifier Is Nothing OrElse
                    oDataBlock.GetDataEngine().CheckUniqueID(oDefinitionRowIdentifier) = True Then

                    ShowHint(_T("Die Definition/en konnte/n nicht angelegt werden!"))
                Else
                    DataExplorerForm.DataExplorer.SelectItem(oDefinitionRowIdentifier)
                End If

                Return oDefinitionRowIdentifier

            Else
                Return Nothing
            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The dialog receives the default values and the explorer form. After a failed check the error
    ''' is shown, but oRowID is still returned; it is Nothing only when AddRisk returned Nothing.
    ''' </summary>
    Private Shared Function AddNewRisk(ByVal DataExplorerForm As frmDataExplorerForm, ByVal oDefaultValues As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim objNewRisk As New frmNewRisk(oDataBlock, oDefaultValues)
        If objNewRisk.ShowInputBox(DataExplorerForm) = DialogResult.OK Then
            Dim oRowID As clRowIdentifier = objNewRisk.AddRisk
            If oRowID Is Nothing OrElse
                    oDataBlock.GetDataEngine().CheckUniqueID(oRowID) = True Then

                ShowError(_T("Fehler: Das Risiko konnte nicht angelegt werden!"))

            Else
                DataExplorerForm.DataExplorer.SelectItem(oRowID)
            End If

            Return oRowID
        Else
            Return Nothing
        End If


    End Function

    Private Shared Function AddNewTimeSeries(ByVal DataExplorerForm As frmDataExplorerForm, ByVal oDefaultValues As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        'ZRK-Auftrag: ein Standardwert aus dem ÜLV-Datensatz wird übernommen
        If oDefaultValues Is Nothing OrElse Not oDefaultValues.Fields.Contains(FieldMap("I0801")) Then
            oDefaultValues = clRowData.GetRowForAddNew(oDataBlock, xtbl.TE.Table, oDataBlock("H0000").ValueString)
        Else
            oDefaultValues.SetFieldData("I0801", oDefaultValues.FieldData("I0801").Value)
        End If

        Dim objNewTimeseries As New frmNewTimeseries(oDataBlock, oDefaultValues)
        If objNewTimeseries.ShowInputBox = DialogResult.OK Then

            ' The same default row given to the dialog goes to AddTimeseries, and the identifier
            ' is returned even after the failure message.
            Dim objRowIdentifier As clRowIdentifier = objNewTimeseries.AddTimeseries(oDefaultValues)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then


                MsgBox(_T("Fehler: Die Zeitreihe konnte nicht angelegt werden!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation)
            Else
                DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)
            End If

            Return objRowIdentifier

        Else
            Return Nothing


        End If

    End Function

    ''' <summary>
    ''' Prepares an unsaved B2 row keyed by CounterValue on the table's key field, with the default
    ''' owner, under the selected root item. When the defaults are a person row (TableID B0), B26B0
    ''' is set to that person's key; defaults from other tables are ignored.
    ''' </summary>
    Private Shared Function AddNewBankAccount(ByVal DataExplorerForm As frmDataExplorerForm, ByVal oDefaultValues As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        Dim tableEntry As mdFieldmap.TableMap.Entry = TableMap("B2")
        Dim oRowID As New clRowIdentifier(oDataBlock.GetDataEngine.CounterValue(oDataBlock, tableEntry.KeyField), tableEntry.DefaultOwner, tableEntry)

        Dim bShowMessage As Boolean

        bShowMessage = True

        Dim objDataEngine As clDataEngine = oDataBlock.GetDataEngine

        ' SwitchTab must precede PrepareAddnew, because the parent passed in is the root item
        ' selected on the tab that is active afterwards.
        DataExplorerForm.DataExplorer.SwitchTab(oRowID.Table.TableID)

        objDataEngine.PrepareAddnew(oDataBlock, oRowID, DataExplorerForm.DataExplorer.ActiveTab.SelectedRootLevelItem)
        If oDefaultValues IsNot Nothing AndAlso oDefaultValues.TableID = "B0" Then
            oDataBlock.SetFieldData("B26B0", oDefaultValues.Identifier.Key)
        End If

        DataExplorerForm.DataExplorer.SelectItem(oRowID, bShowMessage)
        DataExplorerForm.DataExplorer.RaiseChanged(DataExplorerForm, oRowID.TableID)

        Return oRowID


    End Function

    ''' <summary>
    ''' Same counter-key, switch, prepare and select sequence as for bank accounts, for table 8E and
    ''' without default values.
    ''' </summary>
    Private Shared Function AddNewMaterial(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        Dim tableEntry As mdFieldmap.TableMap.Entry = TableMap("8E")
        Dim oRowID As New clRowIdentifier(oDataBlock.GetDataEngine.CounterValue(oDataBlock, tableEntry.KeyField), tableEntry.DefaultOwner, tableEntry)

        Dim bShowMessage As Boolean

        bShowMessage = True

        Dim objDataEngine As clDataEngine = oDataBlock.GetDataEngine

        DataExplorerForm.DataExplorer.SwitchTab(oRowID.Table.TableID)

        objDataEngine.PrepareAddnew(oDataBlock, oRowID, DataExplorerForm.DataExplorer.ActiveTab.SelectedRootLevelItem)

        DataExplorerForm.DataExplorer.SelectItem(oRowID, bShowMessage)
        DataExplorerForm.DataExplorer.RaiseChanged(DataExplorerForm, oRowID.TableID)

        Return oRowID


    End Function

    ''' <summary>
    ''' Same counter-key, switch, prepare and select sequence for table 8F.
    ''' </summary>
    Private Shared Function AddNewOrder(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        Dim tableEntry As mdFieldmap.TableMap.Entry = TableMap("8F")
        Dim oRowID As New clRowIdentifier(oDataBlock.GetDataEngine.CounterValue(oDataBlock, tableEntry.KeyField), tableEntry.DefaultOwner, tableEntry)

        Dim bShowMessage As Boolean

        bShowMessage = True

        Dim objDataEngine As clDataEngine = oDataBlock.GetDataEngine

        DataExplorerForm.DataExplorer.SwitchTab(oRowID.Table.TableID)
        objDataEngine.PrepareAddnew(oDataBlock, oRowID, DataExplorerForm.DataExplorer.ActiveTab.SelectedRootLevelItem)

        DataExplorerForm.DataExplorer.SelectItem(oRowID, bShowMessage)
        DataExplorerForm.DataExplorer.RaiseChanged(DataExplorerForm, oRowID.TableID)

        Return oRowID

    End Function

    ''' <summary>
    ''' Runs the mandator wizard on a new data block from clDataEngine rather than the form's
    ''' DataBlock. On OK it saves the MO and AD rows, puts NewMandator back into the block, confirms
    ''' and selects it. The function always returns Nothing.
    ''' </summary>
    Private Shared Function AddNewMandator(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = clDataEngine.GetNewDataBlock("clAddNewHelper.AddNewMandator")
        Dim NewMandator = clRowData.GetRowForAddNew(oDataBlock, xtbl.MO.Table)


        Dim objForm1 As New frmWizard(oDataBlock, "Main_WizardMandator")
        ' The MO row is placed into the block after the wizard object is built but before
        ' ShowAndFill.
        oDataBlock.Rows.AddOrSet(xtbl.MO.Table, NewMandator)

        If objForm1.ShowAndFill = DialogResult.OK Then
            '2025-07-24,3.33.2.2
            'noch notwendig, da der Name beim "Zeilen-Update" der Person nicht berücksichtigt wird
            oDataBlock.GetRow(xtbl.MO.Table).Save(oDataBlock)
            ' The mandator row is saved first, then the AD person row held in the same block.
            oDataBlock.GetRow(xtbl.AD.Table).Save(oDataBlock)
            'mit Personendaten an DataExplorerForm.DataExplorer.SelectItem
            oDataBlock.Rows.AddOrSet(xtbl.MO.Table, NewMandator)

            ShowInfo(objForm1, _T("Neuer Mandant"), _T("Der Mandant wurde erfolgreich angelegt"), Nothing, Nothing, Nothing, TaskDialogIcon.Information)
            DataExplorerForm.DataExplorer.SelectItem(NewMandator.Identifier)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' AddLimit receives the explorer form; the usual Nothing-or-unused check decides between the
    ''' error and the selection.
    ''' </summary>
    Private Shared Function AddNewThreshold(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock

        Dim objForm2 As New frmNewThreshold(oDataBlock)

        If objForm2.ShowInputBox() = DialogResult.OK Then

            Dim objRowIdentifier As clRowIdentifier = objForm2.AddLimit(DataExplorerForm)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowError(_T("Fehler: Die Anlagegrenze konnte nicht angelegt werden!"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier

        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' AddNewProductTariff on the dialog creates the row; failure is reported and turned into
    ''' Nothing, success is selected and returned.
    ''' </summary>
    Private Shared Function AddNewProductTariff(ByVal DataExplorerForm As frmDataExplorerForm) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        DataExplorerForm.DataExplorer.NotifyBeforeSelChange()

        Dim objForm3 As New frmNewProductTariff(oDataBlock)
        If objForm3.ShowInputBox = DialogResult.OK Then
            Dim objRowIdentifier As clRowIdentifier = objForm3.AddNewProductTariff(DataExplorerForm)

            If objRowIdentifier Is Nothing OrElse
                oDataBlock.GetDataEngine().CheckUniqueID(objRowIdentifier) = True Then

                ShowError(_T("Fehler: Der Tarif konnte nicht angelegt werden !"))
                Return Nothing
            End If
            DataExplorerForm.DataExplorer.SelectItem(objRowIdentifier)

            Return objRowIdentifier
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Generic creation in three stages. It obtains an identifier, computed from the auto counter
    ''' without a dialog when there is no prompt text, otherwise from frmNewRecord. It then prepares
    ''' the add-new row under the active tab's root item and merges the default values, including a
    ''' linked person, before selecting. Any cancel or failed check returns Nothing.
    ''' </summary>
    Private Shared Function AddNewRecordDefault(ByVal DataExplorerForm As frmDataExplorerForm, ByVal strTableID As String, ByVal strMessage As String, ByVal oDefaultValues As clRowData) As clRowIdentifier

        Dim oDataBlock As clDataBlock = DataExplorerForm.DataBlock
        Dim strPrimaryKey As String = ""
        Dim oDataEngine As clDataEngine = oDataBlock.GetDataEngine
        Dim strOwnerID As String = ""

        Dim oRowID As clRowIdentifier = Nothing
        Dim oTable = TableMap(strTableID)

        Dim objNewRecord As New frmNewRecord(oDataBlock)
        Dim strDefaultProduct As String = ""

        'Sonderfall: kopierte Datensätze können nicht angelegt werden
        If oTable.TableID.IsAnyOf("80") Then
            ShowInfo(DataExplorerForm, _T("Datensatz kopieren"), _T("Dieser Datensatztyp kann nicht kopiert werden"), Nothing, Nothing, New String() {_T("Abbrechen")}, TaskDialogIcon.Information)
            Return Nothing
        End If
        ' Only with no prompt text and an enAutoCounterInt or enAutoCounterXP key field is the
        ' identifier built without the dialog; other key types leave oRowID Nothing and fall
        ' through to the dialog.
        If String.IsNullOrEmpty(strMessage) Then
            Select Case oTable.KeyField.FieldType

                Case mdFieldmap.enFieldType.enAutoCounterInt, mdFieldmap.enFieldType.enAutoCounterXP
                    ' The owner follows the table's owner type: a product, mandator or mandant
                    ' chosen in a picker, where an empty choice cancels, or else the table's
                    ' default owner.
                    If oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                        strOwnerID = frmComboBoxBox.AskProduct(oDataBlock, Nothing, "")

                        If IsEmpty(strOwnerID) Then
                            Return Nothing
                        End If
                    ElseIf oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator Then
                        strOwnerID = frmComboBoxBox.AskMandator(oDataBlock, Nothing, "")
                        If IsEmpty(strOwnerID) Then
                            Return Nothing
                        End If
                    ElseIf oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerMandant Then
                        strOwnerID = frmComboBoxBox.AskMandant(oDataBlock, Nothing, "")
                        If IsEmpty(strOwnerID) Then
                            Return Nothing
                        End If

                    Else
                        strOwnerID = oTable.DefaultOwner
                    End If
                    Dim strKey As String = String.Empty
                    ' A key from the default values is reused only if CheckUniqueID reports it
                    ' unused for this owner; otherwise, or without defaults, the next CounterValue
                    ' is taken. Example: copying a row whose key is already stored gives a fresh
                    ' counter key.
                    If oDefaultValues IsNot Nothing AndAlso oDefaultValues.ContainsField(oTable.KeyField) Then
                        If oDataBlock.GetDataEngine.CheckUniqueID(New clRowIdentifier(oDefaultValues.FieldData(oTable.KeyField).ValueString, strOwnerID, oTable)) Then
                            strKey = oDefaultValues.FieldData(oTable.KeyField).ValueString
                        End If
                    End If
                    If IsEmpty(strKey) Then
                        strKey = oDataBlock.GetDataEngine.CounterValue(oDataBlock, oTable.KeyField)
                    End If
                    oRowID = New clRowIdentifier(strKey, strOwnerID, oTable)

            End Select
        End If

        Dim bShowMessage As Boolean = True
        Dim ObjMessage As MsgBoxResult = MsgBoxResult.Ignore
        ' Retry: OK and Verknüpfung mit Word

        If oRowID Is Nothing Then
            ' Ok continues with the entered key. Retry selects the record with that key and the
            ' default owner, then returns Nothing. Any other result cancels.
            ObjMessage = objNewRecord.ShowInputBox(strMessage, strTableID)
            If ObjMessage = MsgBoxResult.Ok Then
                strPrimaryKey = objNewRecord.Key
                ' The dialog's Row becomes the default values only when the caller passed none.
                If oDefaultValues Is Nothing Then
                    oDefaultValues = objNewRecord.Row
                End If

                ' For tables 21 and H0 the entered key itself is the owner candidate.
                If strTableID = "21" OrElse strTableID = "H0" Then
                    strDefaultProduct = strPrimaryKey
                End If

                If strPrimaryKey <> "" Then
                    ' Product- or mandator-owned tables need an owner: the candidate above, or
                    ' else the Owner of the default values. Without either, the user is told and
                    ' nothing is created.
                    If oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                        If String.IsNullOrEmpty(strDefaultProduct) AndAlso oDefaultValues IsNot Nothing Then
                            strDefaultProduct = oDefaultValues.Owner
                        End If
                        If String.IsNullOrEmpty(strDefaultProduct) Then
                            MsgBox(_T("Es wurde kein Produkt ausgewählt!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                            Return Nothing
                        End If

                    ElseIf oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerMandator Then
                        If String.IsNullOrEmpty(strDefaultProduct) AndAlso oDefaultValues IsNot Nothing Then
                            strDefaultProduct = oDefaultValues.Owner
                        End If
                        If String.IsNullOrEmpty(strDefaultProduct) Then
                            MsgBox(_T("Es wurde kein Mandant ausgewählt!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                            Return Nothing
                        End If
                    End If
                    ' CheckUniqueID is True for an unused key, so entering a number that is
                    ' already stored stops with the message below.
                    If oDataEngine.CheckUniqueID(strPrimaryKey, strTableID) = True Then

                        ' Product- and mandator-owned tables take the candidate owner; all others
                        ' take the engine's current owner for the table.
                        If oDataEngine.TableMap.GetOwnerType(strTableID) = mdFieldmap.enOwnerType.enOwnerProdukt Then
                            strOwnerID = strDefaultProduct
                        ElseIf oDataEngine.TableMap.GetOwnerType(strTableID) = mdFieldmap.enOwnerType.enOwnerMandator Then
                            strOwnerID = strDefaultProduct
                        Else
                            strOwnerID = oDataEngine.GetCurrentOwner(strTableID)
                        End If

                        oRowID = New clRowIdentifier(strPrimaryKey, strOwnerID, oDataEngine.TableMap(strTableID))
                    Else
                        Call MsgBox(_T("Die angegebene Nummer existiert bereits !"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                        Return Nothing
                    End If

                Else
                    Call MsgBox(_T("Es wurde keine Nummer angegeben !"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                    Return Nothing
                End If


            ElseIf ObjMessage = MsgBoxResult.Retry Then
                strPrimaryKey = objNewRecord.Key
                oRowID = New clRowIdentifier(strPrimaryKey, oTable.DefaultOwner, oTable)

                DataExplorerForm.DataExplorer.SelectItem(oRowID)
                Return Nothing

            Else
                Return Nothing
            End If
        End If

        ' SwitchTab before PrepareAddnew, so the parent is the root item of the tab showing this
        ' table.
        DataExplorerForm.DataExplorer.SwitchTab(oRowID.Table.TableID)

        oDataEngine.PrepareAddnew(oDataBlock, oRowID, DataExplorerForm.DataExplorer.ActiveTab.SelectedRootLevelItem)
        ' In MLM mode, table 10 also gets a BE row prepared with the same key and owner and no
        ' parent item.
        If Settings.DBProps.MLMModus.Value AndAlso oRowID.Table.TableID = "10" Then
            oDataEngine.PrepareAddnew(oDataBlock, New clRowIdentifier(oRowID.Key, oRowID.Owner, xtbl.BE.Table), Nothing)
        End If
        If strTableID = "20" Then
            ' 20003 receives the owner settled above, either from the picker path or from the
            ' key-check path.
            oDataBlock.SetFieldData("20003", strOwnerID)
        End If
        If strTableID = "91" Then
            ' The default form is set before the defaults are merged, so a non-special 91001 in
            ' the defaults overrides it.
            oDataBlock.SetFieldData("91001", mdCustomForm.GetDefaultForm("Default"))
        End If

        If oDefaultValues IsNot Nothing AndAlso Not oDefaultValues.Empty Then
            ' The link field is the table ID followed by 6B0, so table 20 uses 206B0. It is
            ' handled only when the DataBlock's FieldMap knows that field and the table is not B0
            ' itself.
            Dim sNummerFeldID = strTableID & "6B0"
            If oDataBlock.FieldMap.ContainsKey(sNummerFeldID) AndAlso strTableID <> "B0" Then
                Dim strAdressID As String = String.Empty
                If oDefaultValues.ContainsField(sNummerFeldID) Then
                    strAdressID = oDefaultValues.FieldData(sNummerFeldID).ValueStringNullable
                End If
                If IsNotEmpty(strAdressID) Then
                    ' The linked person row is loaded into the DataBlock. For person tables the
                    ' user may choose a copy, which replaces the AD row in the block and the link
                    ' in the defaults, so the merge below writes the copy's key.
                    Dim oAD As clRowData = oDataBlock.GetRow(New clRowIdentifier(strAdressID, xtbl.AD.Table.DefaultOwner, "B0"))
                    If IsOneOf(strTableID, TableMap.PersonTables) Then
                        oAD = CareAddress(DataExplorerForm, oDataBlock, strAdressID)
                        If oAD IsNot Nothing Then
                            oDataBlock.Rows.Item(xtbl.AD.Table) = oAD
                            'Neue Person
                            oDefaultValues.SetFieldData(sNummerFeldID, oAD.Key)
                        End If
                    End If
                ElseIf oDefaultValues.Fields.Where(Function(fd) fd.TableID = "B0").Any() Then
                    'Adresse mit Default-Wert wird nur weiter geführt, wenn der neue Datensatz auch im Adressstamm verankert ist.
                    '#31681, 27.06.2024
                    strAdressID = oDataBlock.GetDataEngine.CounterValue(oDataBlock, "B0")
                    ' Without a link ID but with B0 fields in the defaults, a new person key is
                    ' drawn from the B0 counter, written to the link field and filled with those
                    ' B0 fields; B0892 defaults to -1 and B0891 to 0 when they are missing.
                    oDataBlock.SetFieldData(sNummerFeldID, strAdressID)
                    Dim oPerson As clRowData = oDataBlock.GetRow(New clRowIdentifier(strAdressID, xtbl.AD.Table.DefaultOwner, "B0"))
                    For Each oFieldData In From fd In oDefaultValues.Fields Where fd.TableID = "B0"
                        oPerson.SetFieldData(oDefaultValues.FieldData(oFieldData))
                    Next

                    If Not oPerson.ContainsField("B0892") Then
                        oPerson.SetFieldData("B0892", -1)
                    End If
                    If Not oPerson.ContainsField("B0891") Then
                        oPerson.SetFieldData("B0891", 0)
                    End If
                End If
            End If
            ' Every non-special field of the defaults, including a link field changed above, is
            ' now written into the DataBlock.
            For Each FieldData In oDefaultValues.ToFieldDataArray
                If FieldData.Field.IsSpecialField Then Continue For
                oDataBlock.SetFieldData(FieldData)
            Next
        End If


        ' Only after an Ok dialog: when CommitImportFromCRM returns True, the row is selected with
        ' the flag False instead of True.
        If ObjMessage = MsgBoxResult.Ok Then
            If objNewRecord.CommitImportFromCRM(oDataBlock, oRowID) Then
                bShowMessage = False
            End If
        End If
        DataExplorerForm.DataExplorer.SelectItem(oRowID, bShowMessage)
        DataExplorerForm.DataExplorer.RaiseChanged(DataExplorerForm, oRowID.TableID)

        Return oRowID

    End Function

    ''' <summary>
    ''' Asks whether to copy the given person or reuse it; only the first button (1000) copies,
    ''' querying the AD row and cloning it with a new AD counter value. Reuse, an empty ID and a
    ''' failed copy all return Nothing, and AddNewRecordDefault then keeps the person row it already
    ''' loaded.
    ''' </summary>
    Public Shared Function CareAddress(Parent As frmManagedForm, DataBlock As clDataBlock, ByVal strAddressID As String) As clRowData
        If IsNotEmpty(strAddressID) Then
            If Parent.ShowInfo(_T("Datensatz kopieren"), _T("Wie soll die im Datensatz enthaltene Person behandelt werden?"), , , {_T("Kopie der Person anlegen"), _T("bestehende Person (nochmals) verwenden")}) = 1000 Then
                Try
                    ' Any exception while querying or cloning is turned into a message and a
                    ' Nothing result.
                    Return DataBlock.QueryRow(New clRowIdentifier(strAddressID, xtbl.AD.Table)).CloneForAddNew(xtbl.AD.Table.GetCounterValue(DataBlock))
                Catch
                    ShowError(_T("Die Adresse konnte nicht kopiert werden"))
                    Return Nothing
                End Try
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps table IDs to the translated prompt for the new-record dialog, and any unlisted ID
    ''' returns Nothing. AddNewRecord uses this text only when no tab level supplies one, and an
    ''' empty result lets AddNewRecordDefault skip the dialog for auto-counter keys.
    ''' </summary>
    Public Shared Function GetNewRecordMessageForTableId(oDataBlock As clDataBlock, strTableId As String) As String
        Dim strMessage As String = Nothing
        Select Case strTableId
            Case "10"
                strMessage = _T("Bitte geben Sie die neue Kundennummer ein:")
            Case "20"
                strMessage = _T("Bitte geben Sie die neue Vertragsnummer ein:")
            Case "50"
                strMessage = _T("Bitte geben Sie die neue Vermittlernummer ein:")
            Case "21"
                strMessage = _T("Bitte geben Sie die Kurzbezeichnung für das neue Produkt ein:")
            Case "29"
                strMessage = _T("Bitte geben Sie das Kürzel für den neuen Tarif ein:")
            Case "23"
                strMessage = _T("Bitte geben Sie die Kurzbezeichnung für die neue Firma ein:")
            Case "2A"
                strMessage = _T("Bitte geben Sie die Kurzbezeichnung für die neue Gesellschaft ein:")
            Case "79"
                strMessage = _T("Bitte geben Sie die neue Nachschlagslisten-Bezeichnung ein:")
            Case "97"
                strMessage = _T("Bitte geben Sie den Namen der neuen Gruppe ein:")
            Case "91"
                strMessage = _T("Bitte geben Sie den Namen der neuen Oberfläche ein:")
            Case "98"
                strMessage = _T("Bitte geben Sie einen Benutzernamen ein:")
            Case "9G"
                strMessage = _T("Bitte geben Sie einen eindeutigen Marketingcode ein:")
            Case "2G"
                strMessage = _T("Bitte geben Sie einen eindeutigen Hinweiscode ein:")
            Case "7S"
                strMessage = _T("Bitte geben Sie eine eindeutige Kennung für die Vorgangsart  ein:")
            Case "H0"
                strMessage = _T("Bitte geben Sie eine eindeutige Kennung für den Mandanten ein:")
            Case "6U"
                strMessage = _T("Bitte geben Sie ein eindeutiges Kürzel für die Übertragungsart ein:")
            Case "08"
                strMessage = _T("Bitte geben Sie das neue Länderkürzel als zweistelligen ISO-3166-Alpha-2-Code ein:")
            Case "06"
                strMessage = _T("Bitte geben Sie das neue Sprachenkürzel als zweistelligen ISO-639-Code ein:")
            Case "64"
                strMessage = _T("Bitte geben Sie den neuen Währungsnamen als dreistelligen ISO-4217-Code ein:")
            Case "01"
                strMessage = _T("Bitte geben Sie die Bankleitzahl der der neuen Bank ein:")
            Case "57"
                strMessage = _T("Bitte geben Sie eine ID-Nummer (nur nummerische Werte) für den neuen Beleg-Nummernkreis ein:")
            Case "56"
                strMessage = _T("Bitte geben Sie eine ID-Nummer (nur nummerische Werte) für die neue Belegart ein:")
            Case "35"
                strMessage = _T("Bitte geben Sie eine ID-Nummer (nur nummerische Werte) für die neue Karrierestufe ein:")
            Case "18"
                strMessage = _T("Bitte geben Sie eine ID-Nummer (nur nummerische Werte) für den neuen Kunden-Status ein:")
            Case "P3"
                strMessage = _T("Bitte geben Sie eine ID-Nummer (nur nummerische Werte) für die neue Planphase ein:")
            Case "12"
                strMessage = _T("Bitte geben Sie eine ID-Nummer (nur nummerische Werte) für den neuen Interessenten-Typ ein:")
        End Select
        Return strMessage
    End Function

End Class
