''' <summary>
''' Hosts the controlling data explorer form and routes its menu commands to the child form shown in
''' the active tab. Almost every handler first checks the active tab's name or the table ID of the
''' selected item, then casts the child form to frmPlanEingabe, frmMasterDetail or frmDataPaneStack
''' and hands the work to it, so the child form does the actual export, import, recalculation or
''' copy. Several pairs of menu entries share one implementation by forwarding to a combined
''' handler. The constructor configures the form and then calls Init, and GetInstance returns the
''' form through GetSingletonFormInstance.
''' </summary>
Public Class frmFramePlan
    Inherits frmMandatorManagementDataExplorerForm

    '---------------------------------------------------------------
    'METHODS
    '---------------------------------------------------------------

    Public Sub New(DataBlock As clDataBlock)


        MyBase.New(DataBlock, "Main_Controlling", True, True)

        Me.Name = "frmFramePlan"

        ' The form settings are assigned before Initialized is set and Init runs, so they are
        ' already in place when Init executes.
        MetaReportsGroup = "Controlling-Metareports"
        SetTitle(_T("Controlling"))

        Icon = SoftwareIcon

        '
        'MODE
        '
        CloseOnEscape = False


        Initialized = True


        Init(Nothing)

    End Sub

    Public Overloads Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFramePlan
        ' The optional DataBlock is passed as the only constructor argument, so it is Nothing when
        ' the caller omits it.
        Return CType(GetSingletonFormInstance(GetType(frmFramePlan), New Object() {DataBlock}, False), frmFramePlan)
    End Function


    Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
        Return mdLicense.enLicenseTask.StartDalmeRiaLiquiPlan
    End Function

    Public Overrides Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)

        ' Only for table "I0" is field I0801 preset to 3, and only when the caller has not already
        ' supplied it (checked through FieldMap). A caller value always wins, and other tables
        ' pass through unchanged.
        If strTableID = "I0" Then
            If Not ((oDefaultValues IsNot Nothing) AndAlso oDefaultValues.Fields.Contains(FieldMap("I0801"))) Then
                ' With no defaults given, a fresh row for xtbl.TE is created and marked as
                ' prepared for adding, so the base method receives a usable default set.
                If oDefaultValues Is Nothing Then
                    oDefaultValues = New clRowData(eAgentur.xtbl.TE.Table)
                    oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
                End If

                oDefaultValues.SetFieldData("I0801", 3)
            End If
        End If

        MyBase.AddNewRecord(strTableID, oDefaultValues)


    End Sub

    Public Sub mnuPlanPostenExport(ByVal sender As Object)

        ' The tab decides the export path. On TabPlanEingabe the export is delegated only when a
        ' P0 item is selected and the child is a frmPlanEingabe; otherwise nothing happens and no
        ' message appears.
        If MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name) = "TabPlanEingabe" Then
            If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
                If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                    CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).Export(sender)
                End If
            End If
        ElseIf MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name) = "TabPlanAufbau" Then
            Dim FileName As String = Nothing
            Dim Info As New List(Of String)
            ' FillBase of the child form identifies the row whose fields make up the file name and
            ' the info lines.
            Dim FilterItem As clRowIdentifier = DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm.FillBase
            ' Exports go into a "Pläne\" subfolder of the configured export path, and CheckPath is
            ' called on it before any file name is built.
            Dim Pfad As String = FixPath(Settings.DBProps.ExportPath.FixedPathValue & "Pläne\")
            Dim Row As clRowData = DataBlock.QueryRow(FilterItem, False)

            CheckPath(Pfad)
            Dim I As Integer = -1

            Do
                FileName = Pfad &
                            Row.FieldData("P0000").ValueString & "_" &
                            Row.FieldData("P0999").ValueString & "_" &
                            Row.FieldData("P0621").ValueString &
                            If(Inc(I) > 0, String.Format("({0})", I), "") &
                            ".xlsx"
            Loop While FileExist(FileName)


            ' These header lines are written with the export: key, P0800 and owner, the P0501 and
            ' P0500 values resolved through DataBlock, the export timestamp and the current user
            ' ID.
            Info.AddRange({
                                   Row.Key & " | " &
                                Row.FieldData("P0800").ValueString & " | " &
                                Row.Owner,
                                   $"Zeitreihe vom {Row.FieldData("P0501", DataBlock).ValueString}",
                                   $"Werte vom {Row.FieldData("P0500", DataBlock).ValueString}",
                                   $"Export am {Now().ToString("dd.MM.yyyy HH:mm:ss")}",
                                   $"Export von {User.UserID}"
                                 })

            ' Here the child form is cast to frmMasterDetail, because the TabPlanAufbau branch
            ' exports its MasterDetail grid.
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.ExportDataXlsx(FileName, True, DataBlock, Info)
        Else
            ' Any other tab cannot export and shows an error.
            ShowError(_T("Export nicht möglich"))
        End If

    End Sub
    ''' <summary>
    ''' Plan export and item export share one handler; the active tab alone decides what is
    ''' exported.
    ''' </summary>
    Public Sub mnuPlanExport(ByVal sender As Object)
        mnuPlanPostenExport(sender)
    End Sub

    Public Sub mnuPostenExport(ByVal sender As Object)
        mnuPlanPostenExport(sender)
    End Sub

    Public Sub mnuPlanPostenImport(ByVal sender As Object)


        If MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name) = "TabPlanEingabe" Then
            If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
                If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                    CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).Import(sender)
                End If
            End If
        ElseIf MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name) = "TabPlanAufbau" Then
            ' On TabPlanAufbau a ucCustomForm is built from the child's CustomForm to run the
            ' "ImportDataPosten" action. Requery follows so the grid shows the imported rows.
            Dim CF As ucCustomForm = ucCustomForm.Factory(DataBlock, CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).CustomForm)
            CF.ExecuteAction("ImportDataPosten")
            CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmMasterDetail).MasterDetail.Requery()
        Else
            ShowError(_T("Import nicht möglich"))
        End If

    End Sub
    Public Sub mnuPlanImport(ByVal sender As Object)
        mnuPlanPostenImport(sender)
    End Sub

    Public Sub mnuPostenImport(ByVal sender As Object)
        mnuPlanPostenImport(sender)
    End Sub

    ''' <summary>
    ''' Unlike export and import, this checks no tab name; it needs only a selected P0 item and a
    ''' frmPlanEingabe child, and does nothing otherwise.
    ''' </summary>
    Public Sub mnuPlanBuhaImport(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).ImportSpecial(sender)
            End If
        End If


    End Sub

    Public Sub mnuPlanRecalc(ByVal sender As Object)


        ' The plain recalc entry maps to the complete recalculation, not the view-only RecalcView.
        mnuPlanRecalcComplete(sender)


    End Sub
    Public Sub mnuPlanRecalcView(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).RecalcView(sender)
            End If
        End If
    End Sub

    Public Sub mnuPlanRecalcComplete(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).Recalc(sender)
            End If
        End If
    End Sub
    ''' <summary>
    ''' SortReset takes no sender; the same P0 and child type checks guard it as in the other plan
    ''' handlers.
    ''' </summary>
    Public Sub mnuPlanSort(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).SortReset()
            End If
        End If
    End Sub
    Public Sub mnuPlanJournalTransactions(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).JournalTransactions(sender)
            End If
        End If
    End Sub

    Public Sub mnuPlanImportSourcesView(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                With CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)
                    ' This import is limited to the visible range, ViewStart to ViewEnd, of the
                    ' calculator intervals.
                    .ImportSources(sender, .Calculator.Intervalls.ViewStart, .Calculator.Intervalls.ViewEnd)
                End With
            End If
        End If
    End Sub

    Public Sub mnuPlanImportSources(ByVal sender As Object)
        mnuPlanImportSourcesComplete(sender)
    End Sub

    Public Sub mnuPlanImportSourcesComplete(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then

                ' Mark maps each of the three tables to import rights (True, False) for
                ' PostenAktualisieren.
                Dim Mark As New Dictionary(Of TableMap.Entry, clImport.clImportRights)

                ' Every answer other than No proceeds. The items are updated first and the sources
                ' are imported afterwards over the full DataStart to DataEnd range, not the view
                ' range.
                If MsgBox(_T("Sollen der Aufbau und die Werte aktualisiert werden?"), MsgBoxStyle.YesNo, _T("Aufbau/Werte aktualisieren")) <> MsgBoxResult.No Then
                    Mark.Add(xtbl.PP.Table, New clImport.clImportRights(True, False))
                    Mark.Add(xtbl.PN.Table, New clImport.clImportRights(True, False))
                    Mark.Add(xtbl.BT.Table, New clImport.clImportRights(True, False))
                    clPlan.PostenAktualisieren(DataBlock, DataBlock.QueryRow(DataExplorer.ActiveTab.SelectedItem, False), Mark)
                    With CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)
                        .ImportSources(sender, .Calculator.Intervalls.DataStart, .Calculator.Intervalls.DataEnd)
                    End With
                End If
            End If
        End If
    End Sub
    <Obsolete("use ribEditLookupLOOKUPGROUP")>
    Public Sub mnuPlanEditLookup(ByVal sender As Object)
        ' The explorer is notified before the "BerechnungAnlass" lookup list is edited, and the
        ' item is reselected only when the dialog returns True, so the view reloads only after a
        ' change.
        DataExplorer.NotifyBeforeSelChange()
        If LookupList.ShowEditDialog("BerechnungAnlass", Me) Then
            DataExplorer.ReselectItem(True)
        End If

    End Sub

    <Obsolete("use mnuTimeseriesItemList")>
    Public Sub mnuPlanUebersichtPosten(ByVal sender As Object)
        Dim cfd As New frmCustomFormDialog(DataBlock, "Plan_PostenListe", _T("Controlling - Liste aller Zeitreihenposten"))
        Dim Params As New Dictionary(Of String, Object)

        ' The dialog is filled from the selected item with an empty parameter set; with no active
        ' tab the item passed is Nothing.
        cfd.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, Params, Me)
    End Sub

    Public Sub mnuPlanTextbausteineListe(ByVal sender As Object)
        Dim cfd As New frmCustomFormDialog(DataBlock, "Plan_TextbausteineListe", _T("Controlling - Liste aller Texte"))
        Dim Params As New Dictionary(Of String, Object)

        cfd.ShowAndFill(DataExplorer.ActiveTab?.SelectedItem, True, Params, Me)
    End Sub

    Public Sub mnuTexteKopierenZeitraum(ByVal sender As Object)


        ' Text copying works only from TabTextePlanHaupt; any other tab gets a hint and the
        ' handler exits before the cast below.
        If Not MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name) = "TabTextePlanHaupt" Then
            ShowHint(_T("Die Werte können nur im Reiter ""Texte"" kopiert werden."))
            Exit Sub
        End If
        ' The first form in the pane stack, index 0, is the custom form that runs the "CopyPeriod"
        ' action.
        Dim uf As frmCustomForm = CType(CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmDataPaneStack).GetForm(0), frmCustomForm)
        uf.CustomForm.ExecuteAction("CopyPeriod")

    End Sub

    Public Sub mnuTexteKopierenPlan(ByVal sender As Object)

        If Not MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name) = "TabTextePlanHaupt" Then
            ShowHint(_T("Die Werte können nur im Reiter ""Texte"" kopiert werden."))
            Exit Sub
        End If
        Dim uf As frmCustomForm = CType(CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmDataPaneStack).GetForm(0), frmCustomForm)
        ' Same lookup as the period copy, but runs the "CopyPlan" action.
        uf.CustomForm.ExecuteAction("CopyPlan")


    End Sub

    Public Sub mnuPlanCopyTransactions(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                With CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe)
                    .CopyTransactions(sender)
                    ' Recalc runs right after copying so the calculated values include the copied
                    ' transactions.
                    .Recalc(Nothing)
                End With
            End If
        End If
    End Sub

    Public Sub mnuPlanCopyPosten(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            With New frmCustomFormDialog(DataBlock, "Plan_PostenKopieren", _T("Posten kopieren"))
                ' The dialog is filled with a row identifier for xtbl.PL instead of the selected
                ' item. The active tab is refreshed after the dialog whatever its outcome, since
                ' the ShowAndFill result is not checked.
                .ShowAndFill(DataBlock.GetRowIdentifier(xtbl.PL.Table), True, Nothing, Me)
                DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Refresh()
            End With

        End If

    End Sub

    Public Sub mnuPlanDeleteTransactions(ByVal sender As Object)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            If TypeOf (DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.ChildForm) Is frmPlanEingabe Then
                ' Deletion is delegated to frmPlanEingabe under the same P0 and child type checks.
                CType(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmPlanEingabe).DeleteTransactions(sender)
            End If
        End If
    End Sub

End Class
