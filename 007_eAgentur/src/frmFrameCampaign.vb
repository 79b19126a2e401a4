' Provides the campaign and mass-print frame form. Other code reaches it through GetInstance, and
' StartCampaign opens it with a fresh data block and adds a prefilled campaign row. New "9E"
' records added under a "9G" root can first prompt the user for a key. Deleting clears records
' linked to the selected item before the base delete runs. Campaigns can also be imported from and
' exported to UTF-8 XML files.
Imports mimevel.Crm

Partial Public Class frmFrameCampaign

    ''' <summary>
    ''' Only builds the designer components; no data block is attached and Init is not run.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Passes the data block, the name "Main_Kampagne" and two flags to the base form, then marks
    ''' the form initialized before Init runs.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)

        MyBase.New(DataBlock, "Main_Kampagne", False, True)

        InitializeComponent()

        SetTitle(_T("Kampagnen und Massendruck", Nothing))

        Icon = Icon.FromHandle(mimevel.res.Icons.campaign_32.GetHicon())

        Initialized = True

        Init(Nothing)

    End Sub

    ''' <summary>
    ''' Returns the form supplied by mdForm.GetSingletonFormInstance, handing DataBlock over in an
    ''' argument array for construction and passing bShow along.
    ''' </summary>
    Public Shared Function GetInstance(ByVal Optional DataBlock As clDataBlock = Nothing, ByVal Optional bShow As Boolean = False) As frmFrameCampaign
        Return DirectCast(mdForm.GetSingletonFormInstance(GetType(frmFrameCampaign), New Object() {DataBlock}, bShow), frmFrameCampaign)
    End Function

    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()
    End Sub

    Public Overrides Sub AddNewRecord(ByVal strTableID As String, Optional ByVal oDefaultValues As clRowData = Nothing)

        ' The prompt applies only when the active tab's first root level is table "9G" and a "9E"
        ' record is requested; every other case goes straight to the generic helper.
        If DataExplorer.ActiveTab.TabDef.RealLevels(0)(0).Table = "9G" AndAlso
            strTableID = "9E" Then

            ' Neue Kampagne soll angefügt werden

            If oDefaultValues Is Nothing Then
                ' Without caller defaults, a new row with an autocounter is created from
                ' xtbl.KP.Table.
                oDefaultValues = DataBlock.GetNewRowWithAutocounter(xtbl.KP.Table, Nothing)
            End If

            ' A supplied row whose 9E807 is already filled skips the prompt entirely.
            If oDefaultValues.FieldData("9E807", Nothing).Empty Then

                oDefaultValues.SetFieldData("9E807", 13, False)

                ' Links the new row to the key of the selected root-level item.
                oDefaultValues.SetFieldData("9E69G", mctrDataExplorer.ActiveTab.SelectedRootLevelItem.Key, False)

                Dim frmNewKampagne = New frmNewRecord(DataBlock)

                ' The entered key is used for 9E800 only when the dialog returns OK and the key is
                ' not empty; otherwise the method shows the cancellation message and returns
                ' without adding anything.
                If frmNewKampagne.ShowInputBox(_T("Neue Kampagne", Nothing), "9E") = MsgBoxResult.Ok AndAlso Not String.IsNullOrEmpty(frmNewKampagne.Key) Then

                    oDefaultValues.SetFieldData("9E800", frmNewKampagne.Key, False)

                Else

                    If frmNewKampagne.ShowInputBox(_T("Neue Kampagne", Nothing), "9E") = MsgBoxResult.Ok AndAlso String.IsNullOrEmpty(frmNewKampagne.Key) Then
                        MsgBox(_T("Neue Kampagne wurde abgebrochen.", Nothing), MsgBoxStyle.Exclamation)
                        Return
                    End If

                    MsgBox(_T("Neue Kampagne wurde abgebrochen.", Nothing), MsgBoxStyle.Exclamation)
                    Return

                End If

            End If

        End If

        clAddNewHelper.AddNewRecord(Me, strTableID, oDefaultValues)

        ' The change event fires only when a row exists, so the explorer can refresh the tab for
        ' that row's table.
        If oDefaultValues IsNot Nothing Then

            DataExplorer.RaiseChanged(Me, oDefaultValues.Identifier.TableID)

        End If

    End Sub

    ''' <summary>
    ''' Because oData.Row is passed as the defaults, AddNewRecord creates no autocounter row; the
    ''' row's Tag carries the parameter cache, and afterwards the data pane switches to tab index 1.
    ''' </summary>
    Public Shared Sub StartCampaign(ByVal oData As clCampaign)
        Dim CampaignForm As frmFrameCampaign = GetInstance(clDataEngine.GetNewDataBlock("frmFrameCampaign:StartCampaign"), False)
        CampaignForm.ShowWithPos()
        oData.FillRowFromProperties()

        ' Parameter cache weitergeben
        oData.Row.Tag = oData.ParameterCache

        CampaignForm.AddNewRecord("9E", oData.Row)
        CampaignForm.DataExplorer.ActiveTab.ActiveDataPane.ShowTab(1)
    End Sub

    Public Overrides Sub Delete()

        ' With nothing selected, nothing is deleted and the base delete is not called.
        If DataExplorer.ActiveTab.SelectedItem Is Nothing Then Exit Sub

        If DataExplorer.ActiveTab.SelectedItem.TableID = "78" Then

            ' Unterliegende Rechnung löschen ?

            Dim DelBerechnung = New clProcessState(DataBlock, DataBlock.GetRow(DataExplorer.ActiveTab.SelectedItem, False, False))

            ' For a "78" item, the first "7A" identity among the process state's additional
            ' targets is looked up.
            Dim oMainRowIdent = DelBerechnung.AdditionalTargets.Find(Function(oIdent) oIdent.TableID = "7A")

            If oMainRowIdent IsNot Nothing Then

                Dim oMainRowData = DataBlock.GetRow(oMainRowIdent, True, False)

                ' That "7A" row is deleted only when 7A613 is empty and 7A806 equals "9G"; the
                ' selected "78" item itself is still removed by the base delete.
                If oMainRowData.FieldData("7A613", Nothing).Empty Then

                    If oMainRowData.FieldData("7A806", Nothing).ValueString = "9G" Then

                        ' ist eine Kampagnenrechnung

                        oMainRowData.Delete(DataBlock)

                    End If

                End If
            End If

        ElseIf DataExplorer.ActiveTab.SelectedItem.TableID = "9E" Then

            ' Sicherstellen, dass der Key gesetzt ist, bei dem zu löschenden Datensatz,
            ' bei neu erzeugten Daten in der Sitzung ist dieser noch Nothing
            If IsNotEmpty(DataExplorer.ActiveTab.SelectedItem.Key) Then

                ' Finds every BR row whose 6I69E refers to the campaign key.
                Dim sql3 = New clSQLQueryNew(xtbl.BR.Table, enSqlFlags.None)
                sql3.Where.AddSimplePart("6I69E", DataExplorer.ActiveTab.SelectedItem.Key)
                Dim brRowList = sql3.GetRowDataList(DataBlock)

                If brRowList.Count > 0 Then

                    ' One match gives the singular text; three matches format the plural text with
                    ' {0} = 3.
                    Select Case ShowInfo(_T("Kampagne löschen", Nothing), If(brRowList.Count = 1, _T("Die zu löschende Kampagne ist bei einer Berechnung hinterlegt. Soll die Kampagne zuerst aus der Berechnung gelöscht werden ?", Nothing), _TF("Die zu löschende Kampagne ist bei {0} Berechnung hinterlegt. Soll die Kampagne zuerst aus den Berechnungen gelöscht werden ?", brRowList.Count)), Nothing, Nothing, {_Option("Ja", enmDialogResults.Yes), _Option("Abbrechen", enmDialogResults.Cancel)})

                        Case enmDialogResults.Yes

                            ' Die Kampagnen-Id bei der angezeigten Berechnung herauslöschen.

                            Dim oBulk As New clRowObjectsBulk
                            ' Each reference is cleared and queued, and all rows are saved
                            ' together in a single bulk save.
                            For Each BRRowData In brRowList
                                BRRowData.SetFieldData("6I69E", Nothing, False)
                                BRRowData.SaveBulk(oBulk)
                            Next
                            oBulk.Save(DataBlock, Nothing, Nothing, True, Nothing)

                        ' Choosing cancel leaves both the BR rows and the campaign untouched.
                        Case Else
                            ' Abgebrochen
                            Exit Sub
                    End Select

                End If
            End If
        End If

        MyBase.Delete()

    End Sub

    Public Sub mnuImportCampaign(ByVal sender As Object)
        Try
            Dim sFileName As String = Nothing
            Dim oCommonDialog As New clCommonDialog
            If oCommonDialog.VBGetOpenFileName(sFileName, "", True, False, False, False, "Kampagne (*.xml)|*.xml", 1, "", "", Nothing) Then
                ' Reads the whole file and decodes it as UTF-8 before checking for content.
                Dim xmlData As String = System.Text.Encoding.UTF8.GetString(LoadFile(sFileName, Integer.MaxValue))
                If IsNotEmpty(xmlData) Then

                    ' The imported campaign row is selected in the explorer straight away.
                    Dim oNewCampaignResult As clRowData = clCampaign.ImportCampaign(DataBlock, xmlData)

                    DataExplorer.SelectItem(oNewCampaignResult, False)

                Else

                    ShowHint(_T("Keine Daten vorhanden.", Nothing))

                End If
            End If
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown.
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub mnuExportCampaign(ByVal sender As Object)

        Try

            If DataExplorer.ActiveTab.SelectedItem.Table.TableID <> "9E" Then ShowHint(_T("Es muss eine Kampagne ausgewählt sein.", Nothing)) : Exit Sub

            Dim oRow = DataBlock.GetRow(DataExplorer.ActiveTab.SelectedItem, True, False)

            ' Suggests the 9E800 value as the file name, e.g. "Spring" gives "Spring.xml"; a
            ' Nothing value yields just ".xml".
            Dim sFileName As String = oRow.FieldData("9E800", Nothing).ValueStringNullable & ".xml"
            Dim oCommonDialog As New clCommonDialog
            If oCommonDialog.VBGetSaveFileName(sFileName, "", True, "Kampagne (*.xml)|*.xml", 1, "", "", "") Then
                ' Writes the row's ToConfigXML output as UTF-8, the same encoding the import
                ' reads.
                WriteBinaryFile(sFileName, System.Text.Encoding.UTF8.GetBytes(oRow.ToConfigXML()))
            End If

        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

End Class
