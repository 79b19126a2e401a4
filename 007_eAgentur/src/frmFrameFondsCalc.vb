' A data-explorer frame that hosts an embedded calculation form page, keeps that form in step with
' the selected record, runs a one-time migration of older calculation data, and guards deletion.
' LoadDataExplorer locates the page whose FormTypeName is "frmFondsCalculation" and stores it in
' frmCalc. ItemSelected, SetTerm and SelectSubItem then route selections to that form. InitToolbar
' checks the UseNewCalculation setting and sets it True once conversion is done or not needed.
' Delete handles tables "6A" and "6F" itself and passes every other table to the base delete.
Imports System.Collections.Generic
Imports System.ComponentModel

Public Class frmFrameFondsCalc

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)

        SetTitle(_T("Berechnungen nach Aufwand zwischen Mandanten", Nothing))
    End Sub

    ''' <summary>
    ''' The title is set here and again in OnLoad, where it follows TranslateControl.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "BerechnungenTransaktionen_Main", False, True)
        InitializeComponent()
        SetTitle(_T("Berechnungen nach Aufwand zwischen Mandanten", Nothing))
        Initialized = True
        Init(Nothing)
        Icon = Icon.FromHandle(mimevel.res.Icons.calculator_32.GetHicon())
    End Sub

    ''' <summary>
    ''' Passes DataBlock as the single constructor argument to the shared singleton lookup; CType
    ''' throws if the returned form is not this type.
    ''' </summary>
    Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameFondsCalc
        Return CType(GetSingletonFormInstance(GetType(frmFrameFondsCalc), New Object() {DataBlock}, False), frmFrameFondsCalc)
    End Function


    Protected Overrides Sub LoadDataExplorer(ctrDataExplorer As ucDataExplorer)
        Try
            MyBase.LoadDataExplorer(ctrDataExplorer)
            ' Only the pages of the first tab's first real level are searched. If no page matches,
            ' Find returns Nothing and frmCalc stays Nothing; an empty Tabs or Levels list throws
            ' and is reported by the Catch below.
            frmCalc = TryCast(ctrDataExplorer.Config.Tabs(0).RealLevels(0)(0).Pages.Find(Function(p) TypeOf p Is ucDataExplorer.clPageList.clPageDescriptorRandomForm _
                                    AndAlso CType(p, ucDataExplorer.clPageList.clPageDescriptorRandomForm).FormTypeName = "frmFondsCalculation"), ucDataExplorer.clPageList.clPageDescriptorRandomForm)

            ' Pushes the root item that is already selected at load time into the calculation
            ' form, so it shows that selection without waiting for an ItemSelected event.
            If mctrDataExplorer.ActiveTab IsNot Nothing AndAlso mctrDataExplorer.ActiveTab.SelectedRootLevelItem IsNot Nothing Then
                SetTerm(mctrDataExplorer.ActiveTab.SelectedRootLevelItem)
            End If


        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()

        ' Runs only while the flag is False. Cancelling the prompt or a failed import leaves it
        ' False, so the check repeats on the next toolbar init.
        If Not Settings.DBProps.UseNewCalculation.Value Then
            Dim qCheckCalc As New clSQLQueryNew(enSqlFlags.None)
            qCheckCalc.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6H000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, "")) 'TRANSART nicht gesetzt
            qCheckCalc.From.Table = xtbl.BL.Table

            ' A zero count starts the migration path. Any nonzero count goes to the Else branch,
            ' which marks the migration as done without converting.
            If DataBlock.DataEngine.GetIntFromQuery(qCheckCalc, False, Nothing) = 0 Then
                Dim dtCalcBL As DataTable
                ' The progress dialog stays open only while the migration query runs and is closed
                ' when the Using block ends.
                Using frmIndeterminatedProgress.ShowProgress(Me)
                    dtCalcBL = DataBlock.GetDataEngine.GetDataTableFromQuery(SQLFunctions.Migrate_Berechnungen, True, Nothing, -1)
                End Using

                ' No rows to convert, so the flag is set and the prompt never appears.
                If dtCalcBL.Rows.Count = 0 Then
                    'Keine Umbenennungen vorzunehmen. Verhindern, dass diese Sachen immer wieder fehlerfrei laufen.
                    Settings.DBProps.UseNewCalculation.Value = True
                    Return
                End If

                ' Result 1000 stands for the first button. Any other result, including
                ' "Abbrechen", falls through the Select Case with nothing done.
                Select Case ShowInfo(_T("Alte Berechnung erkannt", Nothing),
                        _T("Dies ist eine alte Berechnung im Format vor TR606.1. Möchten Sie die Berechnungen aktualisieren?", Nothing), Nothing,
                                    Nothing, {_T("Konvertieren", Nothing), _T("Abbrechen", Nothing)})

                    Case 1000 ' _T("Konvertieren")
                        Using prg As New clProgressCallback(dtCalcBL.Rows.Count, Me)
                            Dim ImportData As New Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights)()
                            ' Each table ID is resolved through TableMap and granted
                            ' clImportRights(True, False). Adding a duplicate ID would throw in
                            ' Dictionary.Add.
                            Dim lsTableIDs() As String = {"6H", "6I", "G1", "G2"}

                            For Each sTableID In lsTableIDs
                                ImportData.Add(DataBlock.TableMap(sTableID), New clImport.clImportRights(True, False))
                            Next

                            ' Columns are mapped automatically from dtCalcBL, and the flag is set
                            ' only when ImportData returns True.
                            If clImport.ImportData(DataBlock, ImportData, dtCalcBL, clImport.AutoAssignColumns(DataBlock, dtCalcBL), prg, Nothing, True, CType(Nothing, clImport.clImportConfiguration)) Then
                                MsgBox(_T("Umbenennung erfolgreich durchgeführt. Die Dokumentenverwalterdaten für Berechnungen nach Aufwand sind nun aktualisiert.", Nothing))
                                'Wenn diese Sachen erfolgreich passiert ist, prüfen wir das ab jetzt nicht mehr.
                                Settings.DBProps.UseNewCalculation.Value = True
                            End If
                        End Using
                End Select
            Else
                'Enthalten GBs Transartkeys was, dann ist die Migration schon vor langer Zeit passiert und wir ignorieren die Berechnungen
                Settings.DBProps.UseNewCalculation.Value = True
            End If
        End If

    End Sub

    Public Overrides Sub Delete()


        ' With no selected item, Delete does nothing.
        If DataExplorer.ActiveTab.SelectedItem IsNot Nothing Then
            If DataExplorer.ActiveTab.SelectedItem.TableID = "6A" Then
                ShowInfo(_T("Datensatz kann nicht gelöscht werden", Nothing),
                         _T("Dieser Datensatz ist nicht löschbar, weil er nur als Vorschaubild für die Belegdatei ({1}) dient. Die Gesamte Berechnung kann jedenfalls gelöscht werden.", Nothing),
                         _T("Berechnung löschen", Nothing), Nothing, Nothing)

                Return
            ElseIf DataExplorer.ActiveTab.SelectedItem.TableID = "6F" Then
                ' Counts 6I000 across BP joined with BL and BR, limited to the selected row. Only
                ' a zero count takes the custom delete path; otherwise the base delete runs.
                Dim query As New clSQLQueryNew(xtbl.BP.Table, enSqlFlags.None)
                query.Fields.Add(New clSQLQueryNew.clGroupFunctionField("6I000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, "")) 'Eingangsdatum nicht gesetzt
                query.From.AddTable(xtbl.BL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                query.From.AddTable(xtbl.BR.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                query.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(DataExplorer.ActiveTab.SelectedItem))

                If DataBlock.GetDataEngine.GetIntFromQuery(query, False, Nothing) = 0 Then

                    ' A clone of the row supplies the read-only check and the key and table name
                    ' shown in the confirmation.
                    Dim dataRecord As clRowData = DataBlock.GetRow(DataExplorer.ActiveTab.SelectedItem, False, False).Clone
                    ' Deletion is also refused when CheckTagActionDelete returns True.
                    If dataRecord.ReadOnly OrElse CheckTagActionDelete() Then
                        MsgBox(_T("Der Datensatz ist schreibgeschützt und kann daher nicht gelöscht werden.", Nothing), vbOKOnly + vbInformation)
                        Return
                    End If

                    ' vbDefaultButton2 makes No the default answer, so pressing Enter does not
                    ' delete.
                    If MsgBox(_TF("Wollen Sie den Datensatz '{0}' (in Tabelle {1}) wirklich löschen?" & vbNewLine & vbNewLine &
                                  "ACHTUNG: Alle mit diesem Datensatz zusammenhängenden Daten werden ebenfalls gelöscht!",
                                  dataRecord.Key, dataRecord.Table.FriendlyName),
                              vbExclamation + vbYesNo + vbDefaultButton2) = MsgBoxResult.Yes Then

                        ' All BL rows joined to the selected BP row are loaded and marked for
                        ' deletion, then written in one bulk save before the main record is
                        ' deleted.
                        Dim qDeleteAll As New clSQLQueryNew(xtbl.BP.Table, enSqlFlags.None)
                        qDeleteAll.Fields.AddRange(xtbl.BL.Table.Fields)
                        qDeleteAll.From.AddTable(xtbl.BL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                        qDeleteAll.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(DataExplorer.ActiveTab.SelectedItem))
                        Dim objBulk As New clRowObjectsBulk
                        For Each dr In qDeleteAll.GetRowDataList(DataBlock)
                            dr.DeleteBulk(objBulk)
                        Next
                        objBulk.Save(DataBlock, Nothing, Nothing, True, Nothing)

                        ' A return of 0 counts as success: the item leaves the explorer and the
                        ' Wiedervorlage list is reloaded. Any other value re-selects the item so
                        ' the view stays on it.
                        If DataBlock.GetDataEngine.DeleteRecordShowError(DataBlock, dataRecord, Nothing, Nothing, Nothing, Nothing) = 0 Then
                            DataExplorer.RemoveItem(DataExplorer.ActiveTab.SelectedItem)

                            'Wir laden die Wiedervorlage neu. Mögliche Einträge werden damit gelöscht.
                            eAgentur.mdForm.GetRunningMainForm.WiedervorlageRequery()
                        Else
                            DataExplorer.SelectItem(DataExplorer.ActiveTab.SelectedItem, False)
                        End If
                    End If

                Else
                    MyBase.Delete()
                End If
            Else
                MyBase.Delete()

            End If

        End If
    End Sub

    ''' <summary>
    ''' Only identifiers of table "6I" are forwarded to the embedded form; all other tables are
    ''' ignored.
    ''' </summary>
    Friend Overrides Sub SelectSubItem(riSub As clRowIdentifier)

        If riSub IsNot Nothing AndAlso riSub.TableID = "6I" Then
            CType(frmCalc.Form, frmFondsCalculation).SelectItem(riSub)
        End If
    End Sub

    ''' <summary>
    ''' Every explorer selection is passed to SetTerm.
    ''' </summary>
    Private Sub frmFrameFondsCalc_ItemSelected(Sender As ucDataExplorer, oIdentifier As clRowIdentifier) Handles Me.ItemSelected

        SetTerm(oIdentifier)

    End Sub

    ''' <summary>
    ''' Does nothing until frmCalc and its form exist. It acts only on "6F" rows whose status is
    ''' enReady, so rows that are not ready and rows of other tables leave the navigator unchanged.
    ''' </summary>
    Public Sub SetTerm(oIdentifier As clRowIdentifier)
        If oIdentifier IsNot Nothing Then
            If frmCalc IsNot Nothing AndAlso frmCalc.Form() IsNot Nothing Then
                If oIdentifier.TableID = "6F" Then
                    Dim data As clRowData = DataBlock.GetRow(oIdentifier, False, False)
                    If data.Status = clRowData.enRowStatus.enReady Then
                        CType(frmCalc.Form, frmFondsCalculation).ConfigureNavigator(data)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Assigned in LoadDataExplorer; it is Nothing before then, or when no page matched the form
    ''' type name.
    ''' </summary>
    Private frmCalc As ucDataExplorer.clPageList.clPageDescriptorRandomForm

End Class
